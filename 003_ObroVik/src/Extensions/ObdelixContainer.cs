using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.Win32;

namespace ObroVik.Extensions
{
	#region Container enums and parameters

	internal enum ObdelixTaskPanePreset { tpsDefault, tpsXP }
	internal enum ObdelixPaneLayout { plHorizontal, plVertical }
	public enum OBDELIXDrawControlState { Up, Hot, Down }
	public enum OBDELIXDrawControlType { Minimize, Close, Menu, Previous, Next, Split }
	internal enum ObdelixSkinPartKind { Header }
	internal enum ObdelixSplitMotion { traverse, frame }
	// OR-ed with an OBDELIXWindowLayout value in one message parameter, so the bits stay above it.
	internal enum ObdelixRefreshKind { Picture = 0x100, Caption = 0x200, HighlightReset = 0x400 }
	// Classic, Luna and Aero are the Windows themes; the others are the office themes (2007 to 2016).
	internal enum ThemeColorIndex { Unknown = -1, Classic, Luna_Blue, Luna_Olive, Luna_Silver, Aero, Black, White, LightGray, DarkGray, Colorful }

	internal class ObdelixSplitterDepth
	{
		internal int Normal;
		internal int Collapsed;

		internal ObdelixSplitterDepth(int normal, int collapsed)
		{
			Normal = normal;
			Collapsed = collapsed;
		}
	}

	[StructLayout(LayoutKind.Sequential)]
	internal struct ObdelixBlinkingParam
	{
		internal IntPtr FormHandle;
		internal OBDELIXWindowLayout Layout;
	}

	[StructLayout(LayoutKind.Sequential)]
	internal struct ObdelixDragOverMinimizedParams
	{
		internal int KeyState;
		internal WindowsAPI.POINT pt;
		internal IntPtr DataObject;
		internal int Effect;
		internal bool Expand;
	}

	#endregion Container enums and parameters

	/// <summary>
	/// A form held by a container: its parameters and the icon shown for it.
	/// </summary>
	public class OBDELIXContainerItem
	{
		private ObdelixFormParam fParam = null;
		private Image fIcon = null;

		internal OBDELIXContainerItem(ObdelixFormParam param)
		{
			fParam = param;
		}

		internal ObdelixFormParam Param
		{
			get { return fParam; }
		}

		internal Image Icon
		{
			get { return fIcon; }
		}

		internal void SetIcon(Image icon)
		{
			// The icon is a copy made for the item, so the old one is disposed.
			if (fIcon != null && fIcon != icon)
				fIcon.Dispose();
			fIcon = icon;
		}
	}

	/// <summary>
	/// The forms shown in one region of a host window.
	/// </summary>
	internal class ObdelixContainer : List<OBDELIXContainerItem>
	{
		private OBDELIXContainerControl fOwner = null;

		internal ObdelixContainer(OBDELIXContainerControl owner)
		{
			fOwner = owner;
		}

		/// <summary>
		/// A copy of the form's icon at the container's icon size, or null.
		/// </summary>
		internal Image GetPictureFromHandle(IntPtr formHandle)
		{
			OBDELIXForm form = Control.FromHandle(formHandle) as OBDELIXForm;
			if (form == null || form.IconImage == null)
				return null;
			return new Bitmap(form.IconImage, fOwner.TaskIconWidth, fOwner.TaskIconHeight);
		}

		internal int GetIndex(ObdelixFormParam param)
		{
			return param != null ? GetIndex(param.FormHandle) : -1;
		}

		internal int GetIndex(IntPtr formHandle)
		{
			for (int i = 0; i < Count; i++)
				if (this[i].Param.FormHandle == formHandle)
					return i;
			return -1;
		}

		internal bool ExistAllowedRegionState(int state)
		{
			foreach (OBDELIXContainerItem item in this)
			{
				OBDELIXForm form = Control.FromHandle(item.Param.FormHandle) as OBDELIXForm;
				if (form != null && form.IsRegionStateAllowed((ObdelixInternalRegionState)state))
					return true;
			}
			return false;
		}

		/// <summary>
		/// Reads the picture or caption again from the form; a zero handle refreshes every item.
		/// </summary>
		internal void Refresh(ObdelixRefreshKind kind, IntPtr formHandle)
		{
			foreach (OBDELIXContainerItem item in this)
			{
				if (formHandle != IntPtr.Zero && item.Param.FormHandle != formHandle)
					continue;
				if (kind == ObdelixRefreshKind.Picture)
					item.SetIcon(GetPictureFromHandle(item.Param.FormHandle));
				else if (kind == ObdelixRefreshKind.Caption)
					item.Param.Caption = WindowsAPI.GetWindowText(item.Param.FormHandle);
			}
		}

		public void Dispose()
		{
			foreach (OBDELIXContainerItem item in this)
				item.SetIcon(null);
			Clear();
		}
	}

	/// <summary>
	/// The host window beside which the container lies. Its window procedure is subclassed: each
	/// size change of the host is shrunk by the pane, and the pane and its form are placed in the
	/// space left.
	/// </summary>
	internal class ObdelixAppWindow
	{
		#region ObdelixAppWindow members

		private const int SWP_FRAMECHANGED = 0x0020;
		private const int ReplyExists = 77;
		private const int ReplyDone = 0x4D;
		private delegate IntPtr WindowProcDelegate(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

		// Procedures that could not be unhooked stay referenced, so the host never calls a
		// collected delegate.
		private static List<WindowProcDelegate> fKeptProcs = new List<WindowProcDelegate>();

		internal WindowsAPI.WINDOWPOS MainPos;
		internal WindowsAPI.WINDOWPOS ScreenPos;
		private OBDELIXForm fOwner = null;
		private OBDELIXContainerControl fContainer = null;
		private IntPtr fHandle = IntPtr.Zero;
		private IntPtr fOldWindowProc = IntPtr.Zero;
		private IntPtr fWindowProcPtr = IntPtr.Zero;
		private WindowProcDelegate fWindowProc = null;
		private WindowsAPI.WINDOWPOS fHostPos;
		private bool fHostPosKnown = false;
		private bool fDisposed = false;

		#endregion ObdelixAppWindow members

		internal ObdelixAppWindow(OBDELIXForm owner, OBDELIXContainerControl container)
		{
			fOwner = owner;
			fContainer = container;
			AppWindowProperty App = owner.fAppWindowProperty;
			fHandle = App.WindowHandle;
			if (fHandle != IntPtr.Zero)
			{
				fWindowProc = new WindowProcDelegate(WindowProc);
				fWindowProcPtr = Marshal.GetFunctionPointerForDelegate(fWindowProc);
				fOldWindowProc = WindowsAPI.SetWindowLongCheckUnicode(fHandle, WindowsAPI.GWL_WNDPROC, fWindowProcPtr);
			}
		}

		public void Dispose()
		{
			if (fDisposed) return;
			fDisposed = true;
			if (fHandle == IntPtr.Zero) return;
			// Only the last subclass can be taken off; otherwise this one stays and passes
			// every message on.
			if (WindowsAPI.GetWindowLongCheckUnicode(fHandle, WindowsAPI.GWL_WNDPROC) == fWindowProcPtr)
				WindowsAPI.SetWindowLongCheckUnicode(fHandle, WindowsAPI.GWL_WNDPROC, fOldWindowProc);
			else
				fKeptProcs.Add(fWindowProc);
			if (fHostPosKnown && WindowsAPI.IsWindow(fHandle))
				WindowsAPI.SetWindowPosAndRestoreStyle(fHandle, IntPtr.Zero, fHostPos.x, fHostPos.y, fHostPos.cx, fHostPos.cy,
					WindowsAPI.SWP_NOZORDER | WindowsAPI.SWP_NOACTIVATE);
		}

		internal IntPtr Handle
		{
			get { return fHandle; }
		}

		internal IntPtr Parent
		{
			get { return WindowsAPI.GetParent(fHandle); }
		}

		internal IntPtr OldWindowProc
		{
			get { return fOldWindowProc; }
		}

		/// <summary>
		/// Makes the host window lay out again: its last full position is set once more, so the
		/// pane is taken off it anew.
		/// </summary>
		internal void ObdelixRefresh()
		{
			if (fHandle == IntPtr.Zero || !WindowsAPI.IsWindow(fHandle)) return;
			WindowsAPI.WINDOWPOS pos = fHostPos;
			if (!fHostPosKnown)
				WindowsAPI.RectToWindowPos(WindowsAPI.GetWindowRect(fHandle, Parent), ref pos);
			WindowsAPI.SetWindowPosAndRestoreStyle(fHandle, IntPtr.Zero, pos.x, pos.y, pos.cx, pos.cy,
				WindowsAPI.SWP_NOZORDER | WindowsAPI.SWP_NOACTIVATE);
		}

		private bool IsLayoutAtSide(int side)
		{
			// Side 1 asks for a pane on the left, 2 for one on the right.
			OBDELIXWindowLayout layout = fContainer.FormLayout;
			if (side == 1)
				return layout == OBDELIXWindowLayout.Left || layout == OBDELIXWindowLayout.DockLeft;
			if (side == 2)
				return layout == OBDELIXWindowLayout.Right || layout == OBDELIXWindowLayout.DockRight;
			return false;
		}

		private IntPtr WindowProc(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam)
		{
			try
			{
				if (!fDisposed)
				{
					if (msg == (int)SubclassMessages.msgExists)
						return (IntPtr)ReplyExists;
					if (msg == (int)SubclassMessages.msgExistsLayout && fContainer.Visible && IsLayoutAtSide((int)wParam))
						return (IntPtr)ReplyExists;
					if (msg == (int)SubclassMessages.msgGetAppWindowPos)
					{
						Marshal.StructureToPtr(ScreenPos, lParam, false);
						return (IntPtr)ReplyDone;
					}
					if (msg == (int)SubclassMessages.msgContainerRefresh && ((int)wParam & 0xFF) == (int)fContainer.FormLayout)
						fContainer.ContainerRefresh((ObdelixRefreshKind)((int)wParam & ~0xFF), false, lParam);
					else if (msg == (int)SubclassMessages.msgHideAllRegionForms)
						fOwner.ObdelixHide(false);
					else if (msg == WindowsAPI.WM_WINDOWPOSCHANGING)
						return DoWindowPosChanging(hWnd, msg, wParam, lParam);
				}
			}
			catch (Exception ex)
			{
				Log.AddException(ex.Message, "ObdelixAppWindow.WindowProc");
			}
			return WindowsAPI.CallWindowProc(fOldWindowProc, hWnd, msg, wParam, lParam);
		}

		private IntPtr DoWindowPosChanging(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam)
		{
			WindowsAPI.WINDOWPOS pos = ObdelixMarshal.PtrToWINDOWPOS(lParam);
			bool sized = (pos.flags & (WindowsAPI.SWP_NOSIZE | WindowsAPI.SWP_NOMOVE)) == 0;
			if (sized && (pos.flags & SWP_FRAMECHANGED) == 0)
			{
				fHostPos = pos;
				fHostPosKnown = true;
			}
			if (!sized || !fContainer.Visible)
				return WindowsAPI.CallWindowProc(fOldWindowProc, hWnd, msg, wParam, lParam);
			MainPos = pos;
			fContainer.RecalcScreenPosition();
			WindowsAPI.WINDOWPOS hostPos = ScreenPos;
			hostPos.hwnd = pos.hwnd;
			Marshal.StructureToPtr(hostPos, lParam, false);
			IntPtr result = WindowsAPI.CallWindowProc(fOldWindowProc, hWnd, msg, wParam, lParam);
			// The form is placed over the main area of the pane, in the parent's coordinates.
			WindowsAPI.WINDOWPOS panePos = fContainer.ScreenPos;
			ObdelixPanePartMain main = fContainer.fMainParts as ObdelixPanePartMain;
			if (main != null)
			{
				Rectangle header, splitter;
				Rectangle area = main.GetAreaBounds(new Rectangle(0, 0, panePos.cx, panePos.cy), out header, out splitter);
				area.Offset(panePos.x, panePos.y);
				fContainer.UpdateFormPosition(area);
			}
			fContainer.DoResize(false);
			return result;
		}
	}

	/// <summary>
	/// Makes the pane of a form blink a few times, then leaves it highlighted.
	/// </summary>
	internal class ObdelixHighLightController
	{
		private const int BlinkCount = 6;
		private const int BlinkInterval = 400;
		private OBDELIXContainerControl fOwner = null;
		private Timer fTimer = null;
		private IntPtr fFormHandle = IntPtr.Zero;
		private int fBlinks = 0;
		private bool fStopped = true;

		internal ObdelixHighLightController(OBDELIXContainerControl owner)
		{
			fOwner = owner;
			fTimer = new Timer();
			fTimer.Interval = BlinkInterval;
			fTimer.Tick += new EventHandler(DoTick);
		}

		public void Dispose()
		{
			fTimer.Stop();
			fTimer.Dispose();
		}

		internal IntPtr FormHandle
		{
			get { return fFormHandle; }
			set { fFormHandle = value; }
		}

		internal bool IsStopped
		{
			get { return fStopped; }
		}

		internal void Initialize(ObdelixBlinkingParam param)
		{
			fFormHandle = param.FormHandle;
			fBlinks = 0;
			fStopped = false;
			fOwner.Highlighted = true;
			fTimer.Start();
		}

		private void DoTick(object sender, EventArgs e)
		{
			fBlinks++;
			if (fBlinks >= BlinkCount)
			{
				fTimer.Stop();
				fStopped = true;
				fOwner.Highlighted = true;
			}
			else
				fOwner.Highlighted = !fOwner.Highlighted;
		}
	}

	/// <summary>
	/// The OLE IDropTarget interface, in its vtable order.
	/// </summary>
	[ComImport, Guid("00000122-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	internal interface IOleDropTarget
	{
		[PreserveSig]
		int OleDragEnter([In, MarshalAs(UnmanagedType.Interface)] object pDataObj, [In, MarshalAs(UnmanagedType.U4)] int grfKeyState, [In, MarshalAs(UnmanagedType.U8)] long pt, [In, Out] ref int pdwEffect);
		[PreserveSig]
		int OleDragOver([In, MarshalAs(UnmanagedType.U4)] int grfKeyState, [In, MarshalAs(UnmanagedType.U8)] long pt, [In, Out] ref int pdwEffect);
		[PreserveSig]
		int OleDragLeave();
		[PreserveSig]
		int OleDrop([In, MarshalAs(UnmanagedType.Interface)] object pDataObj, [In, MarshalAs(UnmanagedType.U4)] int grfKeyState, [In, MarshalAs(UnmanagedType.U8)] long pt, [In, Out] ref int pdwEffect);
	}

	/// <summary>
	/// The OLE drop target of the container window; it hands the calls to the container.
	/// </summary>
	internal class DropTarget : IOleDropTarget
	{
		[DllImport("ole32.dll")]
		private static extern int RegisterDragDrop(IntPtr hwnd, IOleDropTarget target);
		[DllImport("ole32.dll")]
		private static extern int RevokeDragDrop(IntPtr hwnd);

		private OBDELIXContainerControl fOwner = null;
		private IntPtr fHandle = IntPtr.Zero;

		internal DropTarget(OBDELIXContainerControl owner)
		{
			fOwner = owner;
			Application.OleRequired();
			if (RegisterDragDrop(owner.ObdelixHandle, this) == 0)
				fHandle = owner.ObdelixHandle;
		}

		public void Dispose()
		{
			if (fHandle != IntPtr.Zero)
				RevokeDragDrop(fHandle);
			fHandle = IntPtr.Zero;
		}

		public int OleDragEnter(object pDataObj, int grfKeyState, long pt, ref int pdwEffect)
		{
			return fOwner.OleDragEnter(pDataObj, grfKeyState, pt, ref pdwEffect);
		}

		public int OleDragOver(int grfKeyState, long pt, ref int pdwEffect)
		{
			return fOwner.OleDragOver(grfKeyState, pt, ref pdwEffect);
		}

		public int OleDragLeave()
		{
			return fOwner.OleDragLeave();
		}

		public int OleDrop(object pDataObj, int grfKeyState, long pt, ref int pdwEffect)
		{
			return fOwner.OleDrop(pDataObj, grfKeyState, pt, ref pdwEffect);
		}
	}

	/// <summary>
	/// Menu of the forms of a container; the current one is the default item.
	/// </summary>
	internal class ObdelixContextMenu : ContextMenu
	{
		private OBDELIXForm fForm = null;

		internal ObdelixContextMenu(OBDELIXContainerControl owner)
		{
			// The menu reads in the same direction as the container.
			RightToLeft = owner.RightToLeft;
		}

		internal void UpdateItems(ObdelixContainer container, OBDELIXForm owner)
		{
			fForm = owner;
			MenuItems.Clear();
			int current = container.GetIndex(owner.FormParam);
			for (int i = 0; i < container.Count; i++)
			{
				MenuItem item = new MenuItem(container[i].Param.Caption, new EventHandler(DoItemClick));
				item.DefaultItem = i == current;
				MenuItems.Add(item);
			}
		}

		private void DoItemClick(object sender, EventArgs e)
		{
			MenuItem item = sender as MenuItem;
			if (fForm != null && item != null)
				fForm.ObdelixExtract(item.Index);
		}

		internal void ShowAlign(Control control, Point pos, LeftRightAlignment align)
		{
			Show(control, pos, align);
		}
	}

	/// <summary>
	/// Reads the office colour theme of the host version from the registry and tells the
	/// container when it changes. The hidden window only receives the setting broadcasts.
	/// </summary>
	internal class ObdelixMSOTheme : NativeWindow
	{
		private const int WM_SYSCOLORCHANGE = 0x0015;
		private const int WM_SETTINGCHANGE = 0x001A;
		private OBDELIXContainerControl fOwner = null;
		private OBDELIXHostVersion fVersion;
		private ThemeColorIndex fThemeIndex = ThemeColorIndex.Unknown;

		internal ObdelixMSOTheme(OBDELIXContainerControl owner, OBDELIXHostVersion version)
		{
			fOwner = owner;
			fVersion = version;
			fThemeIndex = ReadThemeIndex();
			CreateParams cp = new CreateParams();
			cp.Caption = string.Empty;
			CreateHandle(cp);
		}

		internal ThemeColorIndex ThemeIndex
		{
			get { return fThemeIndex; }
		}

		private ThemeColorIndex ReadThemeIndex()
		{
			int version = (int)fVersion;
			// 2007 and 2010 keep "Theme" (1 blue, 2 silver, 3 black); later versions "UI Theme".
			string valueName = version < 15 ? "Theme" : "UI Theme";
			int defaultValue = version == 12 ? 1 : version == 14 ? 2 : 0;
			int value;
			using (RegistryKey key = Registry.CurrentUser.OpenSubKey(string.Format(@"Software\Microsoft\Office\{0}.0\Common", version)))
				value = Utils.RegGetValue(key, valueName, defaultValue);
			if (version < 15)
			{
				switch (value)
				{
					case 2: return ThemeColorIndex.Luna_Silver;
					case 3: return ThemeColorIndex.Black;
					default: return ThemeColorIndex.Luna_Blue;
				}
			}
			if (version == 15)
			{
				switch (value)
				{
					case 1: return ThemeColorIndex.LightGray;
					case 2: return ThemeColorIndex.DarkGray;
					default: return ThemeColorIndex.White;
				}
			}
			switch (value)
			{
				case 3: return ThemeColorIndex.DarkGray;
				case 4: return ThemeColorIndex.Black;
				case 5: return ThemeColorIndex.White;
				default: return ThemeColorIndex.Colorful;
			}
		}

		protected override void WndProc(ref Message m)
		{
			base.WndProc(ref m);
			if (m.Msg == WM_SETTINGCHANGE || m.Msg == WM_SYSCOLORCHANGE || m.Msg == WindowsAPI.WM_THEMECHANGED)
			{
				ThemeColorIndex index = ReadThemeIndex();
				if (index != fThemeIndex)
				{
					fThemeIndex = index;
					fOwner.DoThemeChanged();
				}
			}
		}
	}
}
