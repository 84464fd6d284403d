using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ObroVik.Extensions
{
	#region Enums

	internal enum OBDELIXWindowLayout { Left, Right, Top, Bottom, Client, Display, DockLeft, DockRight, DockTop, DockBottom }

	internal enum ObdelixItemType { OlUnknown = 0, OlReadingPane = 10, OlNavigationPane, OlTodoBar, OfficeTaskPane = 110, XLMain, XLMain7 }

	// The values line up with ObroVik.XL.OBDELIXRegionState, the code casts between them.
	internal enum ObdelixInternalRegionState { ssHidden = 0, ssNormal = 1, ssMinimized = 2 }

	// The values line up with ObroVik.XL.OBDELIXRegionBorderStyle.
	internal enum OBDELIXInternalRegionBorderStyle { None = 0, FixedSingle = 1 }

	internal enum ObdelixVisualStyle { Office2007Plus = 0 }

	#endregion Enums

	#region Form parameters

	internal class ObdelixFormParam
	{
		internal IntPtr FormHandle = IntPtr.Zero;
		internal string Caption = string.Empty;
	}

	internal class ObdelixFormRegion
	{
		internal ObdelixInternalRegionState State = ObdelixInternalRegionState.ssNormal;
	}

	/// <summary>
	/// What a form needs to know of the host window it is embedded in.
	/// </summary>
	internal struct AppWindowProperty
	{
		internal IntPtr HostHandle, WindowHandle, ReceiverHandle;
		internal int ItemType, Offset, Layout, ContainerType, HostVersion, Splitter;
		internal bool AlwaysShowHeader, CloseButton, SplitterButton;
		internal OBDELIXInternalRegionBorderStyle RegionBorder;
	}

	#endregion Form parameters

	/// <summary>
	/// Form that is embedded in a window of the host application beside its region container.
	/// The container draws header and splitter, the form sits at ScreenPos inside the same parent.
	/// </summary>
	[ComVisible(false)]
	public class OBDELIXForm : Form
	{
		#region Constants

		internal const string SizeKeyValue = "Size";
		// Commands of msgObdelixCommand that reach the form
		internal const int CommandControlKeyPress = 44;
		internal const int CommandDisplayHide = 144;
		internal const int CommandExtract = 357;
		internal const int CommandEnter = 358;
		internal const int CommandLeave = 359;
		private const int ResultOK = 0x4D;
		private const int ResultRedesign = 77;
		// The newest float signature a form of the new design handles itself
		private const int RedesignSignature = 2;

		#endregion Constants

		#region Fields

		internal AppWindowProperty fAppWindowProperty;
		internal int fSplitterStyle = 1;
		private OBDELIXContainerControl fContainer = null;
		private ObdelixFormParam fFormParam = new ObdelixFormParam();
		private ObdelixFormRegion fFormRegion = new ObdelixFormRegion();
		private ObdelixSplitterDepth fSplitterDepth = new ObdelixSplitterDepth(4, 6);
		private WindowsAPI.WINDOWPOS fScreenPos = new WindowsAPI.WINDOWPOS();
		private int fUserWidth = 0;
		private int fUserHeight = 0;
		private bool fInjected = false;
		private bool fFloating = false;
		private Image fIconImage = null;

		#endregion Fields

		#region Constructor

		public OBDELIXForm()
		{
			// The form lives as a child window; the host window becomes its parent when it is shown.
			TopLevel = false;
			FormBorderStyle = FormBorderStyle.None;
			ShowInTaskbar = false;
		}

		#endregion Constructor

		#region Properties

		internal OBDELIXContainerControl Container
		{
			get { return fContainer; }
		}

		internal IntPtr ObdelixHandle
		{
			get { return Handle; }
		}

		internal int HostVersion
		{
			get { return fAppWindowProperty.HostVersion; }
		}

		internal int ItemType
		{
			get { return fAppWindowProperty.ItemType; }
		}

		// True while the container is attached to a window of the host.
		internal bool OSCConnected
		{
			get { return fContainer != null && fContainer.AppWindow != null && fContainer.AppWindow.Handle != IntPtr.Zero; }
		}

		internal bool Injected
		{
			get { return fInjected; }
		}

		internal ObdelixFormParam FormParam
		{
			get
			{
				fFormParam.Caption = Text;
				fFormParam.FormHandle = Handle;
				return fFormParam;
			}
		}

		internal ObdelixFormRegion FormRegion
		{
			get { return fFormRegion; }
		}

		internal ObdelixAppWindow AppWindow
		{
			get { return fContainer != null ? fContainer.AppWindow : null; }
		}

		internal OBDELIXWindowLayout ObdelixLayout
		{
			get { return (OBDELIXWindowLayout)fAppWindowProperty.Layout; }
		}

		internal ObdelixSplitterDepth SplitterDepth
		{
			get { return fSplitterDepth; }
		}

		internal OBDELIXInternalRegionBorderStyle RegionBorderStyle
		{
			get { return fAppWindowProperty.RegionBorder; }
		}

		internal WindowsAPI.WINDOWPOS ScreenPos
		{
			get { return fScreenPos; }
			set { fScreenPos = value; }
		}

		// Until the user or the registry gives a size, the designed size of the form is used.
		internal int UserWidth
		{
			get { return fUserWidth > 0 ? fUserWidth : Width; }
			set { fUserWidth = value; }
		}

		internal int UserHeight
		{
			get { return fUserHeight > 0 ? fUserHeight : Height; }
			set { fUserHeight = value; }
		}

		// Without a splitter the user cannot size the region; only code sets the size.
		internal bool EnableSize
		{
			get { return fSplitterStyle == 0; }
		}

		internal bool IsClientLayout
		{
			get { return ObdelixLayout == OBDELIXWindowLayout.Client; }
		}

		internal bool CloseButtonOnHeader
		{
			get { return fAppWindowProperty.CloseButton; }
		}

		internal Image IconImage
		{
			get
			{
				if (!ShowIcon || Icon == null)
					return null;
				if (fIconImage == null)
					fIconImage = Icon.ToBitmap();
				return fIconImage;
			}
		}

		internal bool InstanceFocused
		{
			get { return ContainsFocus; }
		}

		// A single form shows its header only when the header is always shown.
		internal int MinFormOnContainerWhenShowHeader
		{
			get { return fAppWindowProperty.AlwaysShowHeader ? 1 : 2; }
		}

		internal bool SplitButtonVisible
		{
			get { return fAppWindowProperty.SplitterButton; }
		}

		#endregion Properties

		#region Methods

		internal bool IsDockLayout()
		{
			return ItemType == (int)ObdelixItemType.OfficeTaskPane;
		}

		// Container type 1 is an inspector window, 0 the main window of the host.
		internal bool IsInspector()
		{
			return fAppWindowProperty.ContainerType == 1;
		}

		internal bool IsSplitterVisible()
		{
			return fSplitterStyle != 0 && !IsClientLayout;
		}

		internal bool IsRedesignSupport(int version)
		{
			return fContainer != null && fContainer.NewDesign && version <= RedesignSignature;
		}

		/// <summary>
		/// A plain form knows the normal state only; task panes take the allowed states from their item.
		/// </summary>
		internal virtual bool IsRegionStateAllowed(ObdelixInternalRegionState state)
		{
			return state == ObdelixInternalRegionState.ssNormal;
		}

		internal void SetFormRegionState(ObdelixInternalRegionState state)
		{
			if (fFormRegion.State != state && IsRegionStateAllowed(state))
			{
				fFormRegion.State = state;
				ObdelixRefreshRegion();
			}
		}

		internal virtual ObdelixVisualStyle GetVisualStyle()
		{
			return ObdelixVisualStyle.Office2007Plus;
		}

		// A region that can be minimized opens again when something is dragged over it.
		internal bool EnableOverDragMinimizeEvent()
		{
			return IsRegionStateAllowed(ObdelixInternalRegionState.ssMinimized);
		}

		internal void DoItemsChanged(int reason)
		{
			if (fContainer == null)
				return;
			if ((reason & (int)ObdelixRefreshKind.Caption) != 0)
				fContainer.TaskCaption = Text;
			if ((reason & (int)ObdelixRefreshKind.Picture) != 0)
				fContainer.ContainerRefresh(ObdelixRefreshKind.Picture, false, Handle);
			fContainer.SetItemsList();
		}

		/// <summary>
		/// Moves the form to ScreenPos. Only a normal region shows the form; a floating form keeps its place.
		/// </summary>
		internal void DoResize()
		{
			if (!fInjected || fFloating)
				return;
			int flags = WindowsAPI.SWP_NOZORDER | WindowsAPI.SWP_NOACTIVATE;
			if (fFormRegion.State == ObdelixInternalRegionState.ssNormal)
				flags |= WindowsAPI.SWP_SHOWWINDOW;
			else
				flags |= WindowsAPI.SWP_HIDEWINDOW;
			WindowsAPI.SetWindowPosAndRestoreStyle(Handle, IntPtr.Zero, fScreenPos.x, fScreenPos.y, fScreenPos.cx, fScreenPos.cy, flags);
		}

		/// <summary>
		/// Brings the form of the given container item forward; an index outside the items means this form.
		/// </summary>
		internal void ObdelixExtract(int index)
		{
			IntPtr target = ObdelixHandle;
			if (fContainer != null && index >= 0 && index < fContainer.ContainerItems.Count)
				target = fContainer.ContainerItems[index].Param.FormHandle;
			if (target != ObdelixHandle)
			{
				SubclassMessages.msgObdelixCommand.PostMessage(target, (IntPtr)CommandExtract, IntPtr.Zero);
				return;
			}
			if (fFormRegion.State != ObdelixInternalRegionState.ssNormal)
				SetFormRegionState(ObdelixInternalRegionState.ssNormal);
			if (Visible)
				FocusForm();
		}

		internal void ReleaseFloating()
		{
			if (fContainer != null && fContainer.FloatingFormHandle != IntPtr.Zero)
				fContainer.FloatingFormHandle = IntPtr.Zero;
		}

		internal virtual OBDELIXContainerControl CreateContainer()
		{
			return new OBDELIXContainerControl(this);
		}

		/// <summary>
		/// Embeds the form in the host window that awp names. The container is built after the
		/// properties are set, because its application window reads them.
		/// </summary>
		internal void ObdelixInject(AppWindowProperty awp, bool activate)
		{
			if (fContainer != null && (fContainer.AppWindow == null || fContainer.AppWindow.Handle != awp.WindowHandle))
			{
				fContainer.Dispose();
				fContainer = null;
			}
			fAppWindowProperty = awp;
			fSplitterStyle = awp.Splitter;
			if (fContainer == null)
				fContainer = CreateContainer();
			fContainer.Initialize(awp.ItemType, awp.HostHandle);
			fContainer.InitThemeResources(awp.HostVersion);
			fContainer.TaskCaption = Text;
			if (fContainer.ContainerForm.GetIndex(FormParam) < 0)
				fContainer.ContainerItems.Add(fContainer.ThisItem);
			fInjected = true;
			WindowsAPI.SetParent(Handle, fContainer.AppWindow.Parent);
			fContainer.Show();
			Visible = true;
			// The host lays its window out again; the application window places container and form.
			fContainer.AppWindow.ObdelixRefresh();
			if (activate)
				FocusForm();
		}

		/// <summary>
		/// Takes the form out of the host window. Removing also drops the container, so the host
		/// window gets its whole size back and is no longer subclassed.
		/// </summary>
		internal void ObdelixRelease(bool remove)
		{
			if (fInjected)
			{
				fInjected = false;
				ReleaseFloating();
				fFloating = false;
				Visible = false;
				WindowsAPI.SetParent(Handle, IntPtr.Zero);
				if (fContainer != null)
				{
					fContainer.Hide();
					fContainer.AppWindow.ObdelixRefresh();
				}
			}
			if (remove && fContainer != null)
			{
				fContainer.Dispose();
				fContainer = null;
			}
		}

		/// <summary>
		/// The user dropped a dragged form (this one or one contained in the region) on another side.
		/// </summary>
		internal void ObdelixDropForm(IntPtr formHandle, OBDELIXWindowLayout layout)
		{
			OBDELIXForm form = Control.FromHandle(formHandle) as OBDELIXForm;
			if (form != null && form.ObdelixLayout != layout)
				form.DropToLayout(layout);
		}

		// A plain form is embedded again on the new side of the same window.
		internal virtual void DropToLayout(OBDELIXWindowLayout layout)
		{
			AppWindowProperty awp = fAppWindowProperty;
			awp.Layout = (int)layout;
			ObdelixRelease(true);
			ObdelixInject(awp, true);
		}

		internal virtual void ObdelixHide(bool remove)
		{
			ObdelixRelease(remove);
		}

		internal void ObdelixRefreshRegion()
		{
			if (fInjected && fContainer != null)
			{
				fContainer.SetItemsList();
				fContainer.AppWindow.ObdelixRefresh();
			}
		}

		// The header is drawn by focus (InstanceFocused), so it is painted again when focus comes or goes.
		internal virtual void DoEnter()
		{
			RepaintHeader();
		}

		internal virtual void DoLeave()
		{
			RepaintHeader();
		}

		private void RepaintHeader()
		{
			if (fContainer != null && fInjected)
			{
				fContainer.CanvasChanged();
				fContainer.Invalidate();
			}
		}

		// A minimized region shows the form over the host beside the header, at the user size.
		private bool ShowFloating(WindowsAPI.WINDOWPOS pos)
		{
			if (!fInjected)
				return false;
			switch (ObdelixLayout)
			{
				case OBDELIXWindowLayout.Right:
				case OBDELIXWindowLayout.DockRight:
					pos.x = pos.x + pos.cx - UserWidth;
					pos.cx = UserWidth;
					break;
				case OBDELIXWindowLayout.Top:
				case OBDELIXWindowLayout.DockTop:
					pos.cy = UserHeight;
					break;
				case OBDELIXWindowLayout.Bottom:
				case OBDELIXWindowLayout.DockBottom:
					pos.y = pos.y + pos.cy - UserHeight;
					pos.cy = UserHeight;
					break;
				default:
					pos.cx = UserWidth;
					break;
			}
			fFloating = true;
			WindowsAPI.SetWindowPosAndRestoreStyle(Handle, IntPtr.Zero, pos.x, pos.y, pos.cx, pos.cy, WindowsAPI.SWP_SHOWWINDOW);
			FocusForm();
			return true;
		}

		// An embedded form is a child window: it takes the focus instead of being activated.
		private void FocusForm()
		{
			if (ActiveControl != null)
				ActiveControl.Focus();
			else
				Focus();
		}

		private void HideFloating()
		{
			if (fFloating)
			{
				fFloating = false;
				DoResize();
			}
		}

		#endregion Methods

		#region Overridden methods

		protected override void WndProc(ref Message m)
		{
			switch (m.Msg)
			{
				case (int)SubclassMessages.msgRedesignSupport:
					m.Result = (IntPtr)(IsRedesignSupport((int)m.WParam) ? ResultRedesign : 0);
					return;
				case (int)SubclassMessages.msgSupportMinimize:
					m.Result = (IntPtr)(fInjected ? ResultOK : 0);
					return;
				case (int)SubclassMessages.msgShowFloating:
					if (m.LParam != IntPtr.Zero)
						m.Result = (IntPtr)(ShowFloating((WindowsAPI.WINDOWPOS)Marshal.PtrToStructure(m.LParam, typeof(WindowsAPI.WINDOWPOS))) ? ResultOK : 0);
					return;
				case (int)SubclassMessages.msgHideFloating:
					HideFloating();
					m.Result = (IntPtr)ResultOK;
					return;
				case (int)SubclassMessages.msgSetFloatingPos:
					// The container moved: the floating form follows it.
					if (fFloating && fContainer != null)
						ShowFloating(fContainer.ScreenPos);
					return;
				case (int)SubclassMessages.msgObdelixCommand:
					switch ((int)m.WParam)
					{
						case CommandControlKeyPress:
							// Focus goes back to the control that had it before the host took it.
							if (m.LParam != IntPtr.Zero && WindowsAPI.IsWindow(m.LParam))
								WindowsAPI.SetFocus(m.LParam);
							else if (ActiveControl != null)
								ActiveControl.Focus();
							return;
						case CommandDisplayHide:
							HideFloating();
							m.Result = (IntPtr)ResultOK;
							return;
						case CommandExtract:
							ObdelixExtract(-1);
							return;
						case CommandEnter:
							DoEnter();
							return;
						case CommandLeave:
							DoLeave();
							return;
					}
					break;
			}
			base.WndProc(ref m);
		}

		protected override void OnVisibleChanged(EventArgs e)
		{
			base.OnVisibleChanged(e);
			// Hide() called on an embedded form takes it out of the host as well.
			if (!Visible && fInjected)
				ObdelixHide(false);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				ObdelixRelease(true);
				if (fIconImage != null)
				{
					fIconImage.Dispose();
					fIconImage = null;
				}
			}
			base.Dispose(disposing);
		}

		#endregion Overridden methods
	}
}
