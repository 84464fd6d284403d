using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ObroVik.Extensions
{
	#region Enums and delegates
	/// <summary>
	/// The office major versions; the hooks compare them by order.
	/// </summary>
	internal enum OBDELIXHostVersion { vUnknown = 0, v2000 = 9, v2002 = 10, v2003 = 11, v2007 = 12, v2010 = 14, v2013 = 15, v2016 = 16 }
	internal enum OBDELIXHostType { Excel, Word, Outlook, PowerPoint }
	internal enum OBDELIXEnabledHooks { keyboard, callWndProc, retWndProc, getMessage }
	internal delegate void ObdelixXLCellEventHandler();
	#endregion Enums and delegates

	#region ObdelixIntResource
	/// <summary>
	/// Keeps the unmanaged WINDOWPOS block through which the Outlook hook asks an embedding window
	/// for the area its pane leaves to the host, so no block is allocated per message.
	/// </summary>
	internal class ObdelixIntResource
	{
		private IntPtr fAreaPos = IntPtr.Zero;

		internal ObdelixIntResource()
		{
			fAreaPos = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WindowsAPI.WINDOWPOS)));
		}

		/// <summary>
		/// A region of the explorer is being moved inside a window that holds a pane. The explorer
		/// lays its regions out for the full size of that window, so the new bounds are cut back to
		/// the area the pane leaves. Example: area width 600, region at x 400 asking for 300 gets 200.
		/// </summary>
		internal void DoUpdateOLExplorerParam(IntPtr regionHandle, IntPtr windowPosPtr)
		{
			WindowsAPI.WINDOWPOS pos = ObdelixMarshal.PtrToWINDOWPOS(windowPosPtr);
			if ((pos.flags & WindowsAPI.SWP_NOSIZE) != 0)
				return;
			IntPtr parent = WindowsAPI.GetParent(regionHandle);
			if (parent == IntPtr.Zero || (int)SubclassMessages.msgGetAppWindowPos.SendMessage(parent, IntPtr.Zero, fAreaPos) != 0x4D)
				return;
			WindowsAPI.WINDOWPOS area = ObdelixMarshal.PtrToWINDOWPOS(fAreaPos);
			bool changed = false;
			if (pos.x + pos.cx > area.cx)
			{
				pos.cx = Math.Max(0, area.cx - pos.x);
				changed = true;
			}
			if (pos.y + pos.cy > area.cy)
			{
				pos.cy = Math.Max(0, area.cy - pos.y);
				changed = true;
			}
			if (changed)
				Marshal.StructureToPtr(pos, windowPosPtr, false);
		}

		public void Dispose()
		{
			if (fAreaPos != IntPtr.Zero)
			{
				Marshal.FreeHGlobal(fAreaPos);
				fAreaPos = IntPtr.Zero;
			}
		}
	}
	#endregion ObdelixIntResource

	#region OBDELIXCustomHostHook
	/// <summary>
	/// The hooks of one host: owns the four thread hooks and keeps the state they share (the
	/// focused add-in form and whether a host menu is open).
	/// </summary>
	internal class OBDELIXCustomHostHook
	{
		#region Fields
		protected OBDELIXHostVersion hostVersion = OBDELIXHostVersion.vUnknown;
		protected OBDELIXHostType hostType;
		protected OBDELIXKeyboardHook keyboardHook = null;
		protected OBDELIXMessageHook messageHook = null;
		protected OBDELIXMessageRetHook messageRetHook = null;
		protected OBDELIXGetMessageHook getMessageHook = null;
		protected ObdelixIntResource intResource = null;

		private IntPtr focusedForm = IntPtr.Zero;
		private bool menuActive = false;
		#endregion Fields

		#region Properties
		internal OBDELIXHostVersion HostVersion
		{
			get { return hostVersion; }
		}

		/// <summary>
		/// The add-in form that holds the focus (zero when none). A change tells the form that lost
		/// it and the form that got it, which raise their Leave and Enter events.
		/// </summary>
		internal IntPtr FocusedForm
		{
			get { return focusedForm; }
			set
			{
				if (value == focusedForm)
					return;
				IntPtr oldForm = focusedForm;
				focusedForm = value;
				if (oldForm != IntPtr.Zero)
					SubclassMessages.msgObdelixCommand.PostMessage(oldForm, (IntPtr)OBDELIXForm.CommandLeave, IntPtr.Zero);
				if (focusedForm != IntPtr.Zero)
					SubclassMessages.msgObdelixCommand.PostMessage(focusedForm, (IntPtr)OBDELIXForm.CommandEnter, IntPtr.Zero);
			}
		}

		internal bool MenuActive
		{
			get { return menuActive; }
			set { menuActive = value; }
		}
		#endregion Properties

		#region Methods
		protected void InitializeIntResource()
		{
			intResource = new ObdelixIntResource();
		}

		/// <summary>
		/// Removes a hook; the host classes create them when enable is set.
		/// </summary>
		internal virtual void EnableHooks(OBDELIXEnabledHooks hookID, bool enable)
		{
			if (enable)
				return;
			switch (hookID)
			{
				case OBDELIXEnabledHooks.keyboard:
					if (keyboardHook != null)
						keyboardHook.Dispose();
					keyboardHook = null;
					break;
				case OBDELIXEnabledHooks.callWndProc:
					if (messageHook != null)
						messageHook.Dispose();
					messageHook = null;
					break;
				case OBDELIXEnabledHooks.retWndProc:
					if (messageRetHook != null)
						messageRetHook.Dispose();
					messageRetHook = null;
					break;
				case OBDELIXEnabledHooks.getMessage:
					if (getMessageHook != null)
						getMessageHook.Dispose();
					getMessageHook = null;
					break;
			}
		}

		public virtual void Dispose()
		{
			EnableHooks(OBDELIXEnabledHooks.keyboard, false);
			EnableHooks(OBDELIXEnabledHooks.callWndProc, false);
			EnableHooks(OBDELIXEnabledHooks.retWndProc, false);
			EnableHooks(OBDELIXEnabledHooks.getMessage, false);
			if (intResource != null)
			{
				intResource.Dispose();
				intResource = null;
			}
		}
		#endregion Methods
	}
	#endregion OBDELIXCustomHostHook

	#region OBDELIXThreadHook
	/// <summary>
	/// A Windows hook of the current thread: installed when created, removed by Dispose. OnHookAction
	/// sees each action of the hook and returns true to keep it from the next hooks and the host.
	/// </summary>
	internal abstract class OBDELIXThreadHook
	{
		#region Fields
		private IntPtr fHook = IntPtr.Zero;
		private WindowsAPI.HookProc fHookProc = null;
		#endregion Fields

		protected OBDELIXThreadHook(int hookType)
		{
			fHookProc = new WindowsAPI.HookProc(HookProc);
			fHook = WindowsAPI.SetWindowsHookEx(hookType, fHookProc, IntPtr.Zero, WindowsAPI.GetCurrentThreadId());
		}

		private IntPtr HookProc(int code, IntPtr wParam, IntPtr lParam)
		{
			if (code == WindowsAPI.HC_ACTION)
			{
				try
				{
					if (OnHookAction(wParam, lParam))
						return (IntPtr)1;
				}
				catch (Exception e)
				{
					ExceptionManager.ProcessError(e, this, GetType().Name + ".HookProc");
				}
			}
			return WindowsAPI.CallNextHookEx(fHook, code, wParam, lParam);
		}

		protected abstract bool OnHookAction(IntPtr wParam, IntPtr lParam);

		public virtual void Dispose()
		{
			if (fHook != IntPtr.Zero)
			{
				WindowsAPI.UnhookWindowsHookEx(fHook);
				fHook = IntPtr.Zero;
			}
		}
	}
	#endregion OBDELIXThreadHook

	#region OBDELIXMessageHook
	/// <summary>
	/// WH_CALLWNDPROC hook of the current thread: DefaultHandler sees every message sent to a
	/// window of the thread before the window gets it.
	/// </summary>
	internal abstract class OBDELIXMessageHook : OBDELIXThreadHook
	{
		protected OBDELIXMessageHook() : base(WindowsAPI.WH_CALLWNDPROC)
		{
		}

		protected override bool OnHookAction(IntPtr wParam, IntPtr lParam)
		{
			WindowsAPI.CWPSTRUCT msg = (WindowsAPI.CWPSTRUCT)Marshal.PtrToStructure(lParam, typeof(WindowsAPI.CWPSTRUCT));
			// wParam is non-zero when the message was sent by the current thread.
			DefaultHandler(wParam != IntPtr.Zero, ref msg);
			return false;
		}

		protected abstract void DefaultHandler(bool currentThread, ref WindowsAPI.CWPSTRUCT msg);
	}
	#endregion OBDELIXMessageHook

	#region OBDELIXMessageRetHook
	/// <summary>
	/// WH_CALLWNDPROCRET hook of the current thread: DefaultHandler sees every sent message after
	/// the window handled it, with its result.
	/// </summary>
	internal abstract class OBDELIXMessageRetHook : OBDELIXThreadHook
	{
		protected OBDELIXMessageRetHook() : base(WindowsAPI.WH_CALLWNDPROCRET)
		{
		}

		protected override bool OnHookAction(IntPtr wParam, IntPtr lParam)
		{
			WindowsAPI.CWPRETSTRUCT msg = (WindowsAPI.CWPRETSTRUCT)Marshal.PtrToStructure(lParam, typeof(WindowsAPI.CWPRETSTRUCT));
			DefaultHandler(wParam, ref msg);
			return false;
		}

		protected abstract void DefaultHandler(IntPtr wParam, ref WindowsAPI.CWPRETSTRUCT msg);
	}
	#endregion OBDELIXMessageRetHook

	#region OBDELIXGetMessageHook
	/// <summary>
	/// WH_GETMESSAGE hook of the current thread: DefaultHandler sees every message the host's loop
	/// takes from the queue and may change it before the host dispatches it.
	/// </summary>
	internal class OBDELIXGetMessageHook : OBDELIXThreadHook
	{
		#region Constants
		private const int WM_NULL = 0;
		private const int PM_REMOVE = 1;
		#endregion Constants

		#region Fields
		protected OBDELIXCustomHostHook fParent = null;
		private bool fRemoved = false;
		#endregion Fields

		internal OBDELIXGetMessageHook() : base(WindowsAPI.WH_GETMESSAGE)
		{
		}

		protected override bool OnHookAction(IntPtr wParam, IntPtr lParam)
		{
			WindowsAPI.MSGClass msg = new WindowsAPI.MSGClass();
			Marshal.PtrToStructure(lParam, msg);
			// A message only peeked at stays in the queue and comes again when it is removed.
			fRemoved = ((int)wParam & PM_REMOVE) != 0;
			DefaultHandler(ref msg);
			Marshal.StructureToPtr(msg, lParam, false);
			return false;
		}

		/// <summary>
		/// The host's loop does not pre-process keys the way a Windows Forms loop does, so a key for
		/// a control of an add-in form is offered to it here (Tab, Enter, Escape, mnemonics,
		/// shortcuts); a key it takes becomes WM_NULL and goes no further.
		/// </summary>
		protected virtual void DefaultHandler(ref WindowsAPI.MSGClass msg)
		{
			if (!fRemoved || msg.message < Constants.WM_KEYFIRST || msg.message > Constants.WM_KEYLAST)
				return;
			Control control = null;
			if (Utils.IsObdelixFormControl(msg.hwnd, ref control) && control != null)
			{
				Message m = Message.Create(msg.hwnd, msg.message, msg.wParam, msg.lParam);
				if (control.PreProcessControlMessage(ref m) == PreProcessControlState.MessageProcessed)
					msg.message = WM_NULL;
			}
		}
	}
	#endregion OBDELIXGetMessageHook

	#region OBDELIXKeyboardHook
	/// <summary>
	/// WH_KEYBOARD hook of the current thread. The hosts translate keys such as Delete, the arrows
	/// or F2 into their own commands whatever window has the focus, so while an add-in form has it,
	/// these keys (the ones that type no character) are handed to the focused control directly and
	/// kept from the host. Character keys go the normal way.
	/// </summary>
	internal class OBDELIXKeyboardHook : OBDELIXThreadHook
	{
		#region Constants
		private const int WM_KEYDOWN = 0x100, WM_KEYUP = 0x101;
		#endregion Constants

		#region Fields
		protected OBDELIXCustomHostHook fParent = null;
		#endregion Fields

		internal OBDELIXKeyboardHook() : base(WindowsAPI.WH_KEYBOARD)
		{
		}

		protected override bool OnHookAction(IntPtr wParam, IntPtr lParam)
		{
			return DefaultHandler(wParam, lParam);
		}

		/// <summary>
		/// Returns true when the key (wParam the virtual key, lParam the key flags) was given to the
		/// focused add-in control.
		/// </summary>
		protected virtual bool DefaultHandler(IntPtr wParam, IntPtr lParam)
		{
			if (fParent == null || fParent.FocusedForm == IntPtr.Zero || fParent.MenuActive)
				return false;
			Keys key = (Keys)(int)wParam;
			bool nonCharacter = (key >= Keys.PageUp && key <= Keys.Down) || key == Keys.Insert || key == Keys.Delete ||
				(key >= Keys.F1 && key <= Keys.F24);
			IntPtr focus = WindowsAPI.GetFocus();
			Control control = null;
			if (!nonCharacter || !Utils.IsObdelixFormControl(focus, ref control))
				return false;
			// Bit 31 of the flags is set when the key is released.
			int msg = ((long)lParam & 0x80000000) != 0 ? WM_KEYUP : WM_KEYDOWN;
			Message m = Message.Create(focus, msg, wParam, lParam);
			if (control == null || control.PreProcessControlMessage(ref m) != PreProcessControlState.MessageProcessed)
				WindowsAPI.SendMessage(focus, msg, wParam, lParam);
			return true;
		}
	}
	#endregion OBDELIXKeyboardHook

	#region ADXXLKeyboardHook
	internal class ADXXLKeyboardHook : OBDELIXKeyboardHook
	{
		#region Fields
		private IntPtr hostHandle = IntPtr.Zero;
		#endregion Fields

		#region Constructor
		/// <summary>
		/// Constructor of ADXXLKeyboardHook class.
		/// </summary>
		/// <param name="hostHandle">The host window handle.</param>
		/// <param name="parent">The ADXXLHook instance.</param>
		public ADXXLKeyboardHook(IntPtr hostHandle, ADXXLHook parent)
		{
			this.hostHandle = hostHandle;
			fParent = parent;
		}
		#endregion Constructor

		/// <summary>
		/// While Excel's main window is disabled a modal loop runs (an Excel dialog or a modal form),
		/// which handles its keys itself.
		/// </summary>
		protected override bool DefaultHandler(IntPtr wParam, IntPtr lParam)
		{
			if (hostHandle != IntPtr.Zero && !WindowsAPI.IsWindowEnabled(hostHandle))
				return false;
			return base.DefaultHandler(wParam, lParam);
		}
	}
	#endregion ADXXLKeyboardHook
}
