/*
 * Installs the hooks for a second host type and follows keyboard and focus state. ADXPPHook
 * creates, unless registry settings turn them off, a call-window-procedure hook, a get-message
 * hook and a keyboard hook, each holding the parent in fParent. ADXPPMessageHook keeps the
 * parent's FocusedForm in step with focus changes and, on v2007 and v2010, toggles MenuActive as
 * focus moves into or out of a NetUI window inside an NUIPane, restoring the remembered focus when
 * the menu closes. OBDELIXAuditKeys reports whether a key is down.
 */
using System;

namespace ObroVik.Extensions
{
	#region OBDELIXAuditKeys
	internal class OBDELIXAuditKeys
	{
		public const Int32 HighKey = 0xff;

		private OL.AuditKey auditKey;

		/// <summary>
		/// Every read overwrites the single auditKey field: EnableAction true, and State csReleased
		/// unless bit 0x80 of GetKeyState's result is set, in which case csPressed.
		/// </summary>
		public OL.AuditKey this[System.Windows.Forms.Keys key]
		{
			get
			{
				auditKey.EnableAction = true;
				auditKey.State = OL.AuditKeyState.csReleased;
				Int16 k = WindowsAPI.GetKeyState((int)key);
				if ((k & 0x80) > 0)
					auditKey.State = OL.AuditKeyState.csPressed;
				return auditKey;
			}
		}
	}
	#endregion OBDELIXAuditKeys

	#region ADXPPHook
	internal class ADXPPHook : OBDELIXCustomHostHook
	{
		#region Fields
		private IntPtr receiverHandle = IntPtr.Zero;
		#endregion Fields

		#region Ctor
		public ADXPPHook(int AHostVersion, IntPtr rcvHandle)
		{
			receiverHandle = rcvHandle;
			hostVersion = (OBDELIXHostVersion)AHostVersion;
			hostType = OBDELIXHostType.PowerPoint;
			if (!RegistrySettings.DisableWndProcHook)
				messageHook = new ADXPPMessageHook(this);
			if (!RegistrySettings.DisableGetMessageHook)
				getMessageHook = new ADXPPGetMessageHook(this);
			if (!RegistrySettings.DisableKeyboardHook)
				keyboardHook = new ADXPPKeyboardHook(this);
		}
		#endregion Ctor

		#region Properties
		internal IntPtr ReceiverHandle
		{
			get { return receiverHandle; }
		}
		#endregion Properties

		#region Methods		
		/// <summary>
		/// Enabling creates only a missing keyboard, callWndProc or getMessage hook; other IDs are
		/// ignored, and disabling goes to the base class.
		/// </summary>
		internal override void EnableHooks(OBDELIXEnabledHooks hookID, bool enable)
		{
			if (enable)
			{
				switch(hookID)
				{
					case OBDELIXEnabledHooks.keyboard:
						if (this.keyboardHook == null)
							this.keyboardHook = new ADXPPKeyboardHook(this);
						break;
					case OBDELIXEnabledHooks.callWndProc:
						if (this.messageHook == null)
							this.messageHook = new ADXPPMessageHook(this);
						break;
					case OBDELIXEnabledHooks.getMessage:
						if (this.getMessageHook == null)
							this.getMessageHook = new ADXPPGetMessageHook(this);
						break;
				}
			}
			else
				base.EnableHooks(hookID, enable);
		}
		#endregion Methods
	}
	#endregion ADXPPHook

	#region ADXPPMessageHook
	internal class ADXPPMessageHook : OBDELIXMessageHook
	{
		#region Fields
		private ADXPPHook fParent;

		protected IntPtr HostHandle = IntPtr.Zero;
		protected IntPtr ActiveControl = IntPtr.Zero;
		protected IntPtr ActiveFocus = IntPtr.Zero;

		protected IntPtr FormHandle = IntPtr.Zero;
		protected IntPtr LastFocus = IntPtr.Zero;
		private string className = String.Empty; // class name
		#endregion Fields

		#region Ctor
		public ADXPPMessageHook(ADXPPHook parent)
		{
			this.fParent = parent;
		}
		#endregion Ctor
		#region Methods
		protected override void DefaultHandler(bool currentThread, ref WindowsAPI.CWPSTRUCT msg)
		{
			IntPtr ptrOBDELIXForm = IntPtr.Zero;

			switch (msg.message)
			{
				case (int)OBDELIXWindowsMessageID.WM_SETFOCUS:
					// ActiveFocus records the window gaining focus.
					this.ActiveFocus = msg.hWnd;
					if (!Utils.IsObdelixFormHandle(this.ActiveFocus, ref ptrOBDELIXForm))
						this.fParent.FocusedForm = IntPtr.Zero;
					else
						this.fParent.FocusedForm = ptrOBDELIXForm;
					break;
				case (int)OBDELIXWindowsMessageID.WM_KILLFOCUS:
					if ((this.fParent.HostVersion == OBDELIXHostVersion.v2007) ||
						(this.fParent.HostVersion == OBDELIXHostVersion.v2010))
					{
						string className;
						// First case: the window losing focus is a NetUI window inside an NUIPane,
						// so the menu is closing; MenuActive is cleared and focus returns to
						// LastFocus if that belongs to an OBDELIX form.
						if (WindowsAPI.GetClassName(msg.hWnd) == XLAPIWindows.CLASS_NETUIHWND)
						{
							className = WindowsAPI.GetClassName(WindowsAPI.GetParent(msg.hWnd));
							if (className == XLAPIWindows.CLASS_NUIPANE)
							{
								this.fParent.MenuActive = false;
								if (Utils.IsObdelixFormHandle(this.LastFocus, ref ptrOBDELIXForm))
									WindowsAPI.SetFocus(this.LastFocus);
							}
						}
						else
						{
							// Second case: focus is moving into such a menu window; MenuActive is
							// set and the window losing focus is remembered in LastFocus for the
							// first case.
							if (WindowsAPI.GetClassName(msg.wParam) == XLAPIWindows.CLASS_NETUIHWND)
							{
								className = WindowsAPI.GetClassName(
									WindowsAPI.GetParent(msg.wParam));
								if (className == XLAPIWindows.CLASS_NUIPANE)
								{
									this.fParent.MenuActive = true;
									this.LastFocus = msg.hWnd;
								}
							}
						}
					}
					// On every host version FocusedForm then follows the window receiving focus,
					// held in wParam.
					if (!Utils.IsObdelixFormHandle(msg.wParam, ref ptrOBDELIXForm))
						this.fParent.FocusedForm = IntPtr.Zero;
					else
						this.fParent.FocusedForm = ptrOBDELIXForm;
					break;
			}
		}
		#endregion Methods
	}
	#endregion ADXPPMessageHook

	#region ADXPPGetMessageHook
	internal class ADXPPGetMessageHook : OBDELIXGetMessageHook
	{
		#region Ctor
		public ADXPPGetMessageHook(ADXPPHook parent)
			: base()
		{
			this.fParent = parent;
		}
		#endregion Ctor
	}
	#endregion ADXPPGetMessageHook

	#region ADXPPKeyboardHook
	internal class ADXPPKeyboardHook : OBDELIXKeyboardHook
	{
		#region Ctor
		public ADXPPKeyboardHook(ADXPPHook parent)
		{
			this.fParent = parent;
		}
		#endregion Ctor
	}
	#endregion ADXPPKeyboardHook
}
