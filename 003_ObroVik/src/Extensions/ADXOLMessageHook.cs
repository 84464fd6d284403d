/*
 * Connects the host's window hooks to pane tracking and to a receiver window. ADXOLHook registers
 * itself as the static Instance, creates the TrackWindows registry and, unless registry settings
 * turn them off, a keyboard hook, a call-window-procedure hook and a return hook. The call hook's
 * DefaultHandler first passes selected messages to registered IProcessHookEvent watchers. It then
 * routes focus, position, show and destroy messages back into ADXOLHook, which forwards them to
 * TrackWindows or posts notifications to ReceiverHandle. The mainHandle saved on
 * WM_WINDOWPOSCHANGING is reused by the WM_WINDOWPOSCHANGED that follows it.
 */
using System;
using System.Collections;
using ObroVik.OL;

namespace ObroVik.Extensions
{
	/// <summary>
	/// The constructor overwrites the static Instance, so the most recently created hook is the one
	/// whose ReceiverHandle track windows read.
	/// </summary>
	internal class ADXOLHook : OBDELIXCustomHostHook
	{
		#region Fields
		private IntPtr receiverHandle = IntPtr.Zero;
		private TrackWindows trackWindows = null;
		private ObdelixAppScrollWindow obdelixAppScrollWindow = null;
		private int currentView = 0; // Outlook Page Type === ObdelixItemType
		#endregion Fields

		#region Ctor
		public ADXOLHook(int AHostVersion, IntPtr rcvHandle)
		{
			// Assigned first so that TrackWindow and TrackInspector objects created afterwards can
			// read ReceiverHandle through Instance.
			ADXOLHook.Instance = this;
			hostVersion = (OBDELIXHostVersion)AHostVersion;
			hostType = OBDELIXHostType.Outlook;
			receiverHandle = rcvHandle;
			trackWindows = new TrackWindows(this.HostVersion);
			// A hook whose registry switch is set stays null here but can still be created later
			// through EnableHooks.
			if (!RegistrySettings.DisableKeyboardHook)
				keyboardHook = new ADXOLKeyboardHook(this);
			if (!RegistrySettings.DisableWndProcHook)
				messageHook = new ADXOLMessageHook(this);
			if (!RegistrySettings.DisableRetWndProcHook)
				messageRetHook = new ADXOLMessageRetHook(this);
		}
		#endregion Ctor

		#region Dispose
		public override void Dispose()
		{
			base.Dispose();
			if (this.obdelixAppScrollWindow != null)
			{
				this.obdelixAppScrollWindow.Dispose();
				this.obdelixAppScrollWindow = null;
			}
		}
		#endregion Dispose

		#region Properties
		internal IntPtr ReceiverHandle
		{
			get { return receiverHandle; }
		}
		/// <summary>
		/// Created lazily on first access and released by Dispose.
		/// </summary>
		internal ObdelixAppScrollWindow AppScrollWindow
		{
			get 
			{
				if (this.obdelixAppScrollWindow == null)
					this.obdelixAppScrollWindow = new ObdelixAppScrollWindow();
				return this.obdelixAppScrollWindow;
			}
		}
		internal int CurrentView
		{
			get { return this.currentView; }
			set { this.currentView = value; }
		}
		#endregion Properties

		#region Methods
		/// <summary>
		/// Enabling creates only a hook that is still null, so repeated calls keep the existing
		/// one; other IDs are ignored when enabling, and disabling is left to the base class.
		/// </summary>
		internal override void EnableHooks(OBDELIXEnabledHooks hookID, bool enable)
		{
			if (enable)
			{
				switch(hookID)
				{
					case OBDELIXEnabledHooks.keyboard:
						if (this.keyboardHook == null)
							this.keyboardHook = new ADXOLKeyboardHook(this);
						break;
					case OBDELIXEnabledHooks.retWndProc:
						if (this.messageRetHook == null)
							this.messageRetHook = new ADXOLMessageRetHook(this);
						break;
					case OBDELIXEnabledHooks.callWndProc:
						if (this.messageHook == null)
							this.messageHook = new ADXOLMessageHook(this);
						break;
				}
			}
			else
				base.EnableHooks(hookID, enable);
		}

		/// <summary>
		/// A watcher is dropped silently when it is null or when the call-window-procedure hook was
		/// never created.
		/// </summary>
		public void AddHandleHookWatchObject(IProcessHookEvent watchObject)
		{
			if (watchObject != null)
			{
				if (this.messageHook != null)
					(this.messageHook as ADXOLMessageHook).AddWatchObjects(watchObject);
			}
		}

		/// <summary>
		/// Whether the internal resource follows the size change depends on version: v2010 always,
		/// v2013 and later only while CurrentView is 138, any other version never; v2013 with
		/// CurrentView 0 does nothing. The resource is initialized on first need, and the call is
		/// skipped if it is still null afterwards.
		/// </summary>
		internal void UpdateOLExplorerParam(IntPtr ARegionHandle, IntPtr AWindowPosPtr)
		{
			//	Explorer dimmersions has changed
			bool fixIntResource = this.HostVersion == OBDELIXHostVersion.v2010;
			if (this.HostVersion >= OBDELIXHostVersion.v2013)
				fixIntResource = this.currentView == 138;
			if (fixIntResource)
			{
				if (this.intResource == null)
					this.InitializeIntResource();
				if (this.intResource != null)
					this.intResource.DoUpdateOLExplorerParam(ARegionHandle, AWindowPosPtr);
			}
		}
		/// <summary>
		/// Only on v2010: the parent's current window procedure is called with msgExists, and the
		/// scroll window is attached only when that call returns 77.
		/// </summary>
		internal void UpdateOLScrollBar(IntPtr ScrollHandle)
		{
			if (this.HostVersion == OBDELIXHostVersion.v2010)
			{
				IntPtr hWndParent = WindowsAPI.GetParent(ScrollHandle);
				IntPtr lOldWndProc = WindowsAPI.GetWindowLongCheckUnicode(hWndParent, WindowsAPI.GWL_WNDPROC);
				if ((int)WindowsAPI.CallWindowProc(lOldWndProc, hWndParent, 
					(int)SubclassMessages.msgExists, IntPtr.Zero, IntPtr.Zero) == 77)
				{
					this.AppScrollWindow.Handle = IntPtr.Zero; // disable (if was enabled)
					this.AppScrollWindow.Handle = ScrollHandle;
				}
			}
		}

 
		internal void TrackInspectorWindow(IntPtr hwnd, ObdelixItemType itemType, bool updateState)
		{
			this.trackWindows.InitInspector(hwnd, itemType, updateState);
		}

		internal void TrackExplorerWindow(IntPtr hwnd)
		{
			this.trackWindows.InitExplorer(hwnd);
		}

		internal bool UpdateWindowParams(IntPtr mainHandle, IntPtr trackHandle, ref WindowsAPI.WINDOWPOS wPos)
		{
			return this.trackWindows.UpdateWindowParams(mainHandle, trackHandle, ref wPos);
		}

		internal bool UpdateWindowState(IntPtr hostHandle, IntPtr trackHandle)
		{
			return this.trackWindows.UpdateWindowState(hostHandle, trackHandle);
		}

		internal void DeleteWindow(IntPtr handle)
		{
			this.trackWindows.DeleteWindow(handle);
		}

		/// <summary>
		/// Null until an ADXOLHook is constructed; track window constructors dereference it.
		/// </summary>
		internal static ADXOLHook Instance = null;
		#endregion Methods
	}

	#region ADXOLMessageHook
	internal class ADXOLMessageHook : OBDELIXMessageHook
	{
		#region Fields
		protected ADXOLHook fParent;
		#endregion Fields

		/// <summary>
		/// There is no duplicate check, so a watcher added twice is notified twice per message.
		/// </summary>
		public void AddWatchObjects(IProcessHookEvent watchObject)
		{
			if (watchObject != null)
			{
				lock(watchObject)
				{
					watchObjects.Add(watchObject);
				}
			}
		}

		#region Methods
		protected System.Collections.ArrayList watchObjects = null;
		private IntPtr mainHandle = IntPtr.Zero;

		public ADXOLMessageHook(ADXOLHook parent)
		{
			this.watchObjects = new System.Collections.ArrayList();
			this.fParent = parent;
		}

		public override void Dispose()
		{
			for (int i = 0; i < this.watchObjects.Count; i++)
			{
				if (this.watchObjects[i] is IDisposable)
					(this.watchObjects[i] as IDisposable).Dispose();
			}
			this.watchObjects = null;
			base.Dispose();
		}

		/// <summary>
		/// Only these six messages reach watchers; a watcher whose WindowHandle is zero receives
		/// them for every window, otherwise only for its own handle.
		/// </summary>
		private void ProcessWatchObjects(IntPtr hWnd, int message, IntPtr wParam, IntPtr lParam)
		{
			switch (message)
			{
				case (int)OBDELIXWindowsMessageID.WM_DESTROY:
				case (int)OBDELIXWindowsMessageID.WM_CLOSE:
				case (int)OBDELIXWindowsMessageID.WM_SHOWWINDOW:
				case (int)OBDELIXWindowsMessageID.WM_WINDOWPOSCHANGED:
				case (int)OBDELIXWindowsMessageID.WM_NCDESTROY:
				case (int)OBDELIXWindowsMessageID.WM_EXITSIZEMOVE:
					for (int i = 0; i < this.watchObjects.Count; i++)
					{
						IProcessHookEvent ev = this.watchObjects[i] as IProcessHookEvent;
						if ((ev.WindowHandle == hWnd) || (ev.WindowHandle == IntPtr.Zero))
						{
							ev.ProcessHookEvent(hWnd, message, wParam, lParam);
							// A watcher reporting StopWatch is disposed and removed right after
							// handling the message.
							if (ev.StopWatch)
							{
								IDisposable d = ev as IDisposable;
								if (d != null)
									d.Dispose();
								this.watchObjects.Remove(this.watchObjects[i]);
								// Stepping back keeps the next watcher from being skipped: with
								// [A, B, C], removing A at i = 0 shifts B to index 0, i becomes
								// -1, and the loop increment returns it to 0.
								i--;
							}
						}
					}
					break;
			}
		}

		protected override void DefaultHandler(bool currentThread, ref WindowsAPI.CWPSTRUCT msg)
		{
			IntPtr ptrOBDELIXForm = IntPtr.Zero;

			WindowsAPI.WINDOWPOS wPos;
			this.ProcessWatchObjects(msg.hWnd, msg.message, msg.wParam, msg.lParam);
			switch (msg.message)
			{
				case (int)OBDELIXWindowsMessageID.WM_DESTROY:
					this.fParent.DeleteWindow(msg.hWnd);
					break;
				// msg.hWnd is the window gaining focus; FocusedForm becomes its OBDELIX form or is
				// cleared.
				case (int)OBDELIXWindowsMessageID.WM_SETFOCUS:
					if (!Utils.IsObdelixFormHandle(msg.hWnd, ref ptrOBDELIXForm))
						this.fParent.FocusedForm = IntPtr.Zero;
					else
						this.fParent.FocusedForm = ptrOBDELIXForm;
					break;
				// For WM_KILLFOCUS the window receiving focus is in wParam, so FocusedForm follows
				// the new focus owner.
				case (int)OBDELIXWindowsMessageID.WM_KILLFOCUS:
					if (!Utils.IsObdelixFormHandle(msg.wParam, ref ptrOBDELIXForm))
						this.fParent.FocusedForm = IntPtr.Zero;
					else
						this.fParent.FocusedForm = ptrOBDELIXForm;
					break;
				case (int)OBDELIXWindowsMessageID.WM_WINDOWPOSCHANGING:
					if (msg.lParam != IntPtr.Zero)
					{
						wPos = (WindowsAPI.WINDOWPOS)System.Runtime.InteropServices.Marshal.PtrToStructure(
							msg.lParam, typeof(WindowsAPI.WINDOWPOS));
						// Kept in mainHandle because the following WM_WINDOWPOSCHANGED passes it
						// to UpdateWindowState.
						this.mainHandle = WindowsAPI.GetAncestor(msg.hWnd, WindowsAPI.GetAncestorFlags.GetRoot);
						// False means TrackWindows did not handle this window; only then is a
						// FullpageUIHost window checked for show or hide, posting 1 or 0 together
						// with its parent.
						if (!this.fParent.UpdateWindowParams(this.mainHandle, msg.hWnd, ref wPos))
						{
							bool showing = ((wPos.flags & WindowsAPI.SWP_SHOWWINDOW) > 0);
							bool hiding = ((wPos.flags & WindowsAPI.SWP_HIDEWINDOW) > 0);
							if (showing || hiding)
							{
								//	Backstage is showing or hiding
								string sClassName = WindowsAPI.GetClassName(msg.hWnd);
								if (sClassName == "FullpageUIHost")
								{
									if (showing)
										WatchEngineMessages.msgBackStageShow.PostMessage(this.fParent.ReceiverHandle,
											WindowsAPI.GetParent(msg.hWnd), (IntPtr)1);
									if (hiding)
										WatchEngineMessages.msgBackStageShow.PostMessage(this.fParent.ReceiverHandle,
											WindowsAPI.GetParent(msg.hWnd), IntPtr.Zero);
								}
							}
						}
						// Runs for every WM_WINDOWPOSCHANGING with a non-null lParam, tracked or
						// not.
						this.fParent.UpdateOLExplorerParam(msg.hWnd, msg.lParam);
					}
					break;
				case (int)OBDELIXWindowsMessageID.WM_WINDOWPOSCHANGED: // show and move events
					this.fParent.UpdateWindowState(this.mainHandle, msg.hWnd);
					break;
				case (int)OBDELIXWindowsMessageID.WM_SHOWWINDOW: // to watch for Explorer window
					// A top-level window being hidden (wParam zero) is dropped from tracking as on
					// WM_DESTROY.
					if ((WindowsAPI.GetParent(msg.hWnd) == IntPtr.Zero) && (msg.wParam == IntPtr.Zero))
						this.fParent.DeleteWindow(msg.hWnd);
					break;
			}
		}
		#endregion Methods
	}
	#endregion ADXOLMessageHook

	#region ADXOLMessageRetHook
	internal class ADXOLMessageRetHook : OBDELIXMessageRetHook
	{
		#region Fields
		private ADXOLHook fParent = null;
		#endregion Fields

		#region Ctor
		internal ADXOLMessageRetHook(ADXOLHook parent)
		{
			this.fParent = parent;
		}
		#endregion Ctor

		#region Methods
		protected override void DefaultHandler(IntPtr wParam, ref WindowsAPI.CWPRETSTRUCT msg)
		{
		}
		#endregion Methods
	}
	#endregion ADXOLMessageRetHook

	#region ADXOLKeyboardHook
	internal class ADXOLKeyboardHook : OBDELIXKeyboardHook
	{
		#region Ctor
		public ADXOLKeyboardHook(ADXOLHook parent)
		{
			this.fParent = parent;
		}
		#endregion Ctor
	}
	#endregion ADXOLKeyboardHook
}
