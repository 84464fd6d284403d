/*
 * Thin managed layer over user32, kernel32, gdi32 and uxtheme for inspecting, moving, subclassing
 * and painting windows. Wherever a window long, window procedure or message loop is involved, the
 * helpers call IsWindowUnicode and pick the W or A export to match, and on 64-bit processes the
 * Ptr variants. CustomSubclass swaps a window's procedure through SetWindowLongCheckUnicode and
 * forwards unhandled messages through CallWindowProc, so each instance owns exactly one replaced
 * procedure at a time. LockWindowUpdate shares one static counter across all callers, so each lock
 * must be paired with one unlock. Rectangles move between RECT, WINDOWPOS and
 * System.Drawing.Rectangle through the conversion helpers.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;

namespace ObroVik.Extensions
{
	#region WindowsAPI
	/// <summary>
	/// The user32, kernel32, gdi32 and uxtheme functions the framework calls, with the structures
	/// they take and the helpers built on them.
	/// </summary>
	internal static class WindowsAPI
	{
		#region Constants
		/// <summary>
		/// Indexes for GetWindowLongCheckUnicode and SetWindowLongCheckUnicode; CustomSubclass
		/// writes GWL_WNDPROC to swap the procedure.
		/// </summary>
		internal const int GWL_WNDPROC = -4, GWL_ID = -12, GWL_STYLE = -16;
		/// <summary>
		/// When a call carries SWP_SHOWWINDOW or SWP_HIDEWINDOW, SetWindowPosAndRestoreStyle leaves
		/// the visible bit to the system.
		/// </summary>
		internal const int SWP_NOSIZE = 0x1, SWP_NOMOVE = 0x2, SWP_NOZORDER = 0x4, SWP_NOACTIVATE = 0x10, SWP_SHOWWINDOW = 0x40, SWP_HIDEWINDOW = 0x80;
		internal const int WM_PAINT = 0x0F, WM_ERASEBKGND = 0x14, WM_SETCURSOR = 0x20, WM_WINDOWPOSCHANGING = 0x46, WM_WINDOWPOSCHANGED = 0x47, WM_THEMECHANGED = 0x31A;
		internal const int WS_CHILD = 0x40000000, WS_CLIPSIBLINGS = 0x04000000, WS_CLIPCHILDREN = 0x02000000;
		/// <summary>
		/// Declared uint to match the cmd parameter of the GetWindow import.
		/// </summary>
		internal const uint GW_HWNDNEXT = 2, GW_CHILD = 5;
		/// <summary>
		/// Hook ids for SetWindowsHookEx; HC_ACTION is the hook code at which the hook data is
		/// valid.
		/// </summary>
		internal const int WH_KEYBOARD = 2, WH_GETMESSAGE = 3, WH_CALLWNDPROC = 4, WH_CALLWNDPROCRET = 12, HC_ACTION = 0;

		/// <summary>
		/// Used by CheckVisibleStyle and by the masking in SetWindowPosAndRestoreStyle.
		/// </summary>
		private const int WS_VISIBLE = 0x10000000;
		/// <summary>
		/// PeekMessage with PM_REMOVE takes each message off the queue, so the loop in
		/// PreProcessMessages ends once the range is empty.
		/// </summary>
		private const uint PM_REMOVE = 1;
		#endregion Constants

		#region Enums
		/// <summary>
		/// GetRoot makes GetAncestor walk parents up to the top-level window; used by
		/// GetMainHandle.
		/// </summary>
		internal enum GetAncestorFlags { GetRoot = 2 }
		internal enum GetWindow_Cmd : uint { GW_HWNDNEXT = 2, GW_CHILD = 5 }
		/// <summary>
		/// Weights written straight into LOGFONT.lfWeight by GetSystemFont.
		/// </summary>
		internal enum LogFontStyles { FW_MEDIUM = 500, FW_BOLD = 700 }
		/// <summary>
		/// GetSystemFont drops the first two characters of the member name, so ncMenuFont becomes
		/// "MenuFont", a SystemFonts name.
		/// </summary>
		internal enum NCFont { ncMenuFont }
		/// <summary>
		/// Result of GetScrollType, chosen from the window's proportions.
		/// </summary>
		internal enum ScrollType { vertical, horizontal }
		internal enum WM { WINDOWPOSCHANGING = 0x46 }
		internal enum SWP { SWP_SHOWWINDOW = 0x40 }
		#endregion Enums

		#region Structures
		/// <summary>
		/// Layout of the structure that lParam points to in WM_WINDOWPOSCHANGING and
		/// WM_WINDOWPOSCHANGED; read through ObdelixMarshal.PtrToWINDOWPOS, so field order must
		/// stay as declared.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		internal struct WINDOWPOS
		{
			public IntPtr hwnd, hwndInsertAfter;
			public int x, y, cx, cy, flags;
		}

		/// <summary>
		/// Sequential layout read from the lParam of a WH_CALLWNDPROC hook; the unusual order
		/// (lParam before wParam) is the system's layout and must not be rearranged.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		internal struct CWPSTRUCT
		{
			public IntPtr lParam, wParam;
			public int message;
			public IntPtr hWnd;
		}

		[StructLayout(LayoutKind.Sequential)]
		internal struct CWPRETSTRUCT
		{
			// The low half of the LRESULT; the layout keeps the pointer-sized slot.
			public int result;
			public IntPtr lParam, wParam;
			public int message;
			public IntPtr hWnd;
		}

		/// <summary>
		/// Reference-type view of the leading fields of MSG, without time and pt; it can be
		/// marshaled from a pointer because those four fields come first in the same order.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		internal class MSGClass
		{
			public IntPtr hwnd;
			public int message;
			public IntPtr wParam, lParam;
		}

		/// <summary>
		/// Filled by PeekMessageA/W in PreProcessMessages and passed by ref to TranslateMessage and
		/// DispatchMessageA/W.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		internal struct MSG
		{
			public IntPtr hwnd;
			public int message;
			public IntPtr wParam, lParam;
			public int time;
			public POINT pt;
		}

		[StructLayout(LayoutKind.Sequential)]
		internal struct RECT { public int Left, Top, Right, Bottom; }

		[StructLayout(LayoutKind.Sequential)]
		internal struct POINT { public int X, Y; }

		/// <summary>
		/// cbSize must hold the structure's size before the call; GetWindowInfo sets it.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		internal struct WINDOWINFO
		{
			public int cbSize;
			public RECT rcWindow, rcClient;
			public int dwStyle, dwExStyle, dwWindowStatus, cxWindowBorders, cyWindowBorders;
			public ushort atomWindowType, wCreatorVersion;
		}

		/// <summary>
		/// CharSet.Auto lets Font.ToLogFont fill the face name in the platform's character set.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
		internal class LOGFONT
		{
			public int lfHeight, lfWidth, lfEscapement, lfOrientation, lfWeight;
			public byte lfItalic, lfUnderline, lfStrikeOut, lfCharSet, lfOutPrecision, lfClipPrecision, lfQuality, lfPitchAndFamily;
			/// <summary>
			/// 32 characters including the terminator is the fixed face-name length of the native
			/// LOGFONT.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
			public string lfFaceName;
		}
		#endregion Structures

		#region Delegates
		/// <summary>
		/// A handler sets handled to true to keep the message from the window's original procedure;
		/// its return value then becomes the message result.
		/// </summary>
		internal delegate IntPtr CustomWindowProc(IntPtr hwnd, int uMsg, IntPtr wParam, IntPtr lParam, ref bool handled);
		/// <summary>
		/// A delegate passed to SetWindowsHookEx must stay referenced for as long as the hook is
		/// installed, or the garbage collector may collect it while native code still calls it.
		/// </summary>
		internal delegate IntPtr HookProc(int code, IntPtr wParam, IntPtr lParam);
		private delegate IntPtr WndProc(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);
		#endregion Delegates

		#region CustomSubclass
		/// <summary>
		/// Subclasses the window given as Handle: every message goes to OnCallRetWndProc first and
		/// then, unless a handler sets handled, to the window's own procedure. Setting Handle to
		/// another window (or zero) gives the previous one its procedure back.
		/// </summary>
		internal class CustomSubclass
		{
			#region Fields
			/// <summary>
			/// Window whose procedure is currently replaced; zero when none.
			/// </summary>
			private IntPtr fHandle = IntPtr.Zero;
			/// <summary>
			/// Procedure returned by SetWindowLong when subclassing; written back when the handle
			/// is released and used to forward unhandled messages.
			/// </summary>
			private IntPtr fOldWndProc = IntPtr.Zero;
			/// <summary>
			/// Held in a field so the delegate behind the native function pointer is not collected
			/// while installed.
			/// </summary>
			private WndProc fWndProc = null;
			#endregion Fields

			internal event CustomWindowProc OnCallRetWndProc;

			internal IntPtr Handle
			{
				get { return fHandle; }
				set
				{
					// Without this check, assigning the same window twice would store the
					// subclass's own procedure as the old one, and every forwarded message would
					// loop back into WindowProc.
					if (value == fHandle)
						return;
					if (fHandle != IntPtr.Zero)
					{
						// A destroyed window cannot take its procedure back, so the stored pointer
						// is only dropped.
						if (IsWindow(fHandle))
							SetWindowLongCheckUnicode(fHandle, GWL_WNDPROC, fOldWndProc);
						fOldWndProc = IntPtr.Zero;
					}
					fHandle = value;
					if (fHandle != IntPtr.Zero)
					{
						// Created once and reused for every handle, so the function pointer handed
						// to the system stays the same delegate.
						if (fWndProc == null)
							fWndProc = new WndProc(WindowProc);
						fOldWndProc = SetWindowLongCheckUnicode(fHandle, GWL_WNDPROC, Marshal.GetFunctionPointerForDelegate(fWndProc));
					}
				}
			}

			private IntPtr WindowProc(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam)
			{
				// Kept locally: a handler may dispose the subclass while the message is still on its way.
				IntPtr oldWndProc = fOldWndProc;
				bool handled = false;
				IntPtr result = IntPtr.Zero;
				// Copying the event to a local keeps a handler removed on another path from
				// turning the call into a null dereference.
				CustomWindowProc handler = OnCallRetWndProc;
				if (handler != null)
					result = handler(hWnd, msg, wParam, lParam, ref handled);
				if (handled)
					return result;
				// Forwards through the A or W call that matches the window, using the procedure
				// captured at entry.
				return CallWindowProc(oldWndProc, hWnd, msg, wParam, lParam);
			}

			/// <summary>
			/// Releasing the handle first puts the original procedure back; only then are handlers
			/// cleared.
			/// </summary>
			public void Dispose()
			{
				Handle = IntPtr.Zero;
				OnCallRetWndProc = null;
			}
		}
		#endregion CustomSubclass

		#region Imports
		[DllImport("user32.dll")] internal static extern IntPtr GetParent(IntPtr hWnd);
		[DllImport("user32.dll")] internal static extern IntPtr GetAncestor(IntPtr hWnd, GetAncestorFlags flags);
		[DllImport("user32.dll")] internal static extern IntPtr GetDesktopWindow();
		[DllImport("user32.dll")] internal static extern IntPtr GetWindow(IntPtr hWnd, uint cmd);
		[DllImport("user32.dll")] internal static extern bool PostMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);
		[DllImport("user32.dll", CharSet = CharSet.Auto)] internal static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);
		/// <summary>
		/// Both variants are imported so PreProcessMessages can read messages in the window's own
		/// character set.
		/// </summary>
		[DllImport("user32.dll")] internal static extern bool PeekMessageA(out MSG msg, HandleRef hWnd, uint min, uint max, uint remove);
		[DllImport("user32.dll")] internal static extern bool PeekMessageW(out MSG msg, HandleRef hWnd, uint min, uint max, uint remove);
		[DllImport("user32.dll")] internal static extern IntPtr DispatchMessageA(ref MSG msg);
		[DllImport("user32.dll")] internal static extern IntPtr DispatchMessageW(ref MSG msg);
		[DllImport("user32.dll")] internal static extern bool IsWindowUnicode(IntPtr hWnd);
		[DllImport("user32.dll")] internal static extern bool IsWindow(IntPtr hWnd);
		[DllImport("user32.dll")] internal static extern bool IsWindowVisible(IntPtr hWnd);
		[DllImport("user32.dll")] internal static extern IntPtr SetFocus(IntPtr hWnd);
		[DllImport("user32.dll")] internal static extern IntPtr SetParent(IntPtr child, IntPtr parent);
		[DllImport("user32.dll")] internal static extern bool EnableWindow(IntPtr hWnd, bool enable);
		/// <summary>
		/// Renamed so the managed LockWindowUpdate wrapper can keep its nesting count under the
		/// plain name.
		/// </summary>
		[DllImport("user32.dll", EntryPoint = "LockWindowUpdate")] internal static extern bool APILockWindowUpdate(IntPtr hWnd);
		[DllImport("user32.dll")] internal static extern bool GetWindowRect(IntPtr hWnd, out RECT rect);
		[DllImport("user32.dll")] internal static extern bool OffsetRect(ref RECT rect, int dx, int dy);
		[DllImport("user32.dll")] internal static extern bool ClientToScreen(IntPtr hWnd, ref Point pt);
		[DllImport("user32.dll")] internal static extern bool GetCursorPos(out POINT pt);
		[DllImport("user32.dll")] internal static extern short GetKeyState(int vKey);
		[DllImport("user32.dll")] internal static extern IntPtr GetDC(IntPtr hWnd);
		[DllImport("user32.dll")] internal static extern IntPtr GetWindowDC(IntPtr hWnd);
		[DllImport("user32.dll")] internal static extern int ReleaseDC(IntPtr hWnd, IntPtr hDC);
		[DllImport("user32.dll")] internal static extern uint GetWindowThreadProcessId(IntPtr hWnd, out uint pid);
		[DllImport("user32.dll")] internal static extern IntPtr SetWindowsHookEx(int idHook, HookProc proc, IntPtr hMod, uint threadId);
		[DllImport("user32.dll")] internal static extern bool UnhookWindowsHookEx(IntPtr hHook);
		[DllImport("user32.dll")] internal static extern IntPtr CallNextHookEx(IntPtr hHook, int code, IntPtr wParam, IntPtr lParam);
		[DllImport("user32.dll")] internal static extern IntPtr GetFocus();
		[DllImport("user32.dll")] internal static extern bool IsWindowEnabled(IntPtr hWnd);
		[DllImport("gdi32.dll")] internal static extern int GetDeviceCaps(IntPtr hDC, int index);
		[DllImport("kernel32.dll", CharSet = CharSet.Auto)] internal static extern IntPtr LoadLibrary(string name);
		[DllImport("kernel32.dll")] internal static extern bool FreeLibrary(IntPtr hModule);
		/// <summary>
		/// Export names are ANSI strings with no A/W suffix, hence CharSet.Ansi with ExactSpelling.
		/// </summary>
		[DllImport("kernel32.dll", CharSet = CharSet.Ansi, ExactSpelling = true)] internal static extern IntPtr GetProcAddress(IntPtr hModule, string name);
		[DllImport("kernel32.dll")] internal static extern uint GetCurrentProcessId();
		[DllImport("kernel32.dll")] internal static extern uint GetCurrentThreadId();
		[DllImport("uxtheme.dll")] internal static extern bool IsAppThemed();
		[DllImport("uxtheme.dll")] internal static extern bool IsThemeActive();
		[DllImport("uxtheme.dll", CharSet = CharSet.Unicode)] internal static extern IntPtr OpenThemeData(int hWnd, string classList);
		[DllImport("uxtheme.dll")] internal static extern int CloseThemeData(IntPtr hTheme);
		[DllImport("uxtheme.dll", CharSet = CharSet.Unicode)] internal static extern int GetCurrentThemeName(StringBuilder file, int fileLen, StringBuilder color, int colorLen, StringBuilder size, int sizeLen);

		[DllImport("user32.dll", EntryPoint = "GetClassNameW", CharSet = CharSet.Unicode)] private static extern int APIGetClassName(IntPtr hWnd, StringBuilder name, int maxCount);
		[DllImport("user32.dll", EntryPoint = "GetWindowTextLengthW")] private static extern int APIGetWindowTextLength(IntPtr hWnd);
		[DllImport("user32.dll", EntryPoint = "GetWindowTextW", CharSet = CharSet.Unicode)] private static extern int APIGetWindowText(IntPtr hWnd, StringBuilder text, int maxCount);
		[DllImport("user32.dll")] private static extern IntPtr GetWindowLongW(IntPtr hWnd, int index);
		[DllImport("user32.dll")] private static extern IntPtr GetWindowLongA(IntPtr hWnd, int index);
		/// <summary>
		/// The Ptr exports exist only in 64-bit user32, so the wrappers reach them only when
		/// IntPtr.Size is 8.
		/// </summary>
		[DllImport("user32.dll")] private static extern IntPtr GetWindowLongPtrW(IntPtr hWnd, int index);
		[DllImport("user32.dll")] private static extern IntPtr GetWindowLongPtrA(IntPtr hWnd, int index);
		[DllImport("user32.dll")] private static extern IntPtr SetWindowLongW(IntPtr hWnd, int index, IntPtr value);
		[DllImport("user32.dll")] private static extern IntPtr SetWindowLongA(IntPtr hWnd, int index, IntPtr value);
		[DllImport("user32.dll")] private static extern IntPtr SetWindowLongPtrW(IntPtr hWnd, int index, IntPtr value);
		[DllImport("user32.dll")] private static extern IntPtr SetWindowLongPtrA(IntPtr hWnd, int index, IntPtr value);
		[DllImport("user32.dll")] private static extern IntPtr CallWindowProcW(IntPtr proc, IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);
		[DllImport("user32.dll")] private static extern IntPtr CallWindowProcA(IntPtr proc, IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);
		[DllImport("user32.dll")] private static extern bool SetWindowPos(IntPtr hWnd, IntPtr insertAfter, int x, int y, int cx, int cy, int flags);
		[DllImport("user32.dll", EntryPoint = "GetWindowInfo")] private static extern bool APIGetWindowInfo(IntPtr hWnd, ref WINDOWINFO info);
		[DllImport("user32.dll")] internal static extern bool GetClientRect(IntPtr hWnd, out RECT rect);
		[DllImport("user32.dll")] private static extern int MapWindowPoints(IntPtr from, IntPtr to, ref RECT rect, int count);
		[DllImport("user32.dll")] private static extern bool TranslateMessage(ref MSG msg);
		[DllImport("kernel32.dll", EntryPoint = "GetModuleFileNameW", CharSet = CharSet.Unicode)] private static extern int APIGetModuleFileName(IntPtr hModule, StringBuilder name, int size);
		#endregion Imports

		#region Window helpers
		internal static string GetClassName(IntPtr hWnd)
		{
			// 256 characters is the longest class name; a failed call leaves the builder empty, so
			// the result is an empty string.
			StringBuilder name = new StringBuilder(256);
			APIGetClassName(hWnd, name, name.Capacity);
			return name.ToString();
		}

		internal static string GetWindowText(IntPtr hWnd)
		{
			// The extra character leaves room for the terminator; if the text grows between the
			// two calls the result is truncated to the first length.
			StringBuilder text = new StringBuilder(APIGetWindowTextLength(hWnd) + 1);
			APIGetWindowText(hWnd, text, text.Capacity);
			return text.ToString();
		}

		/// <summary>
		/// Reads a window long through the A or W function that matches the window's character set,
		/// pointer-sized on 64-bit processes.
		/// </summary>
		internal static IntPtr GetWindowLongCheckUnicode(IntPtr hWnd, int index)
		{
			bool unicode = IsWindowUnicode(hWnd);
			if (IntPtr.Size == 8)
				return unicode ? GetWindowLongPtrW(hWnd, index) : GetWindowLongPtrA(hWnd, index);
			return unicode ? GetWindowLongW(hWnd, index) : GetWindowLongA(hWnd, index);
		}

		/// <summary>
		/// Returns the previous value, which CustomSubclass keeps as the old window procedure.
		/// </summary>
		internal static IntPtr SetWindowLongCheckUnicode(IntPtr hWnd, int index, IntPtr value)
		{
			bool unicode = IsWindowUnicode(hWnd);
			if (IntPtr.Size == 8)
				return unicode ? SetWindowLongPtrW(hWnd, index, value) : SetWindowLongPtrA(hWnd, index, value);
			return unicode ? SetWindowLongW(hWnd, index, value) : SetWindowLongA(hWnd, index, value);
		}

		internal static IntPtr CallWindowProc(IntPtr proc, IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam)
		{
			if (IsWindowUnicode(hWnd))
				return CallWindowProcW(proc, hWnd, msg, wParam, lParam);
			return CallWindowProcA(proc, hWnd, msg, wParam, lParam);
		}

		/// <summary>
		/// Removes the pending messages of hWnd in the given range and lets the add-in's control
		/// pre-process each of them (dialog keys, mnemonics, shortcuts), as a Windows Forms message
		/// loop would; the ones it does not take are translated and dispatched. Returns true when the
		/// control took at least one.
		/// </summary>
		internal static bool PreProcessMessages(IntPtr hWnd, int msgFirst, int msgLast)
		{
			bool result = false;
			bool unicode = IsWindowUnicode(hWnd);
			HandleRef window = new HandleRef(null, hWnd);
			MSG msg;
			// Reads only messages for hWnd whose ids fall in msgFirst..msgLast, in the window's
			// character set.
			while (unicode ? PeekMessageW(out msg, window, (uint)msgFirst, (uint)msgLast, PM_REMOVE) :
				PeekMessageA(out msg, window, (uint)msgFirst, (uint)msgLast, PM_REMOVE))
			{
				// Wraps the native message so Windows Forms pre-processing (dialog keys,
				// mnemonics, shortcuts) can run on it.
				Message m = Message.Create(msg.hwnd, msg.message, msg.wParam, msg.lParam);
				// Finds the control owning msg.hwnd or, failing that, the nearest parent window
				// that is a control.
				Control control = Control.FromChildHandle(msg.hwnd);
				if (control != null && control.PreProcessControlMessage(ref m) == PreProcessControlState.MessageProcessed)
				{
					result = true;
					// A message the control processed is neither translated nor dispatched, so no
					// character message is generated from it.
					continue;
				}
				// TranslateMessage turns key messages into character messages before dispatch, as
				// a normal message loop does.
				TranslateMessage(ref msg);
				if (unicode)
					DispatchMessageW(ref msg);
				else
					DispatchMessageA(ref msg);
			}
			return result;
		}

		internal static bool CheckVisibleStyle(IntPtr hWnd)
		{
			// The style is widened to long before masking so the same test works with both pointer
			// sizes.
			return ((long)GetWindowLongCheckUnicode(hWnd, GWL_STYLE) & WS_VISIBLE) != 0;
		}

		/// <summary>
		/// Locks nest: only the first lock and the unlock that matches it reach the system, which
		/// allows one locked window at a time.
		/// </summary>
		internal static bool LockWindowUpdate(IntPtr hWnd)
		{
			// Trace: Lock(A) takes the count from 0 to 1 and locks A; Lock(B) takes it to 2 and
			// returns true without locking B; Unlock takes it to 1 and returns true; the next
			// Unlock takes it to 0 and calls the system with zero. An unlock at count 0 goes
			// straight to the system.
			if (hWnd != IntPtr.Zero)
			{
				if (fLockCount++ > 0)
					return true;
			}
			else if (fLockCount > 0 && --fLockCount > 0)
				return true;
			return APILockWindowUpdate(hWnd);
		}
		private static int fLockCount = 0;

		/// <summary>
		/// SetWindowPos that puts back the style bits the window's owner changed while handling the
		/// move; the visible bit is left to the call when it shows or hides the window.
		/// </summary>
		internal static bool SetWindowPosAndRestoreStyle(IntPtr hWnd, IntPtr insertAfter, int x, int y, int cx, int cy, int flags)
		{
			// Style captured before the move, so changes made while the move is handled can be
			// detected.
			int style = (int)(long)GetWindowLongCheckUnicode(hWnd, GWL_STYLE);
			bool result = SetWindowPos(hWnd, insertAfter, x, y, cx, cy, flags);
			// Example: flags with SWP_SHOWWINDOW give mask ~WS_VISIBLE, so the visible bit comes
			// from the current style; otherwise mask -1 restores every bit.
			int mask = (flags & (SWP_SHOWWINDOW | SWP_HIDEWINDOW)) != 0 ? ~WS_VISIBLE : -1;
			int current = (int)(long)GetWindowLongCheckUnicode(hWnd, GWL_STYLE);
			// Example with mask -1: style 0x40000000, current 0x42000000 after the move; the xor
			// 0x02000000 is non-zero, so 0x40000000 is written back. With a show flag, style
			// 0x40000000 and current 0x50000000 differ only in WS_VISIBLE, so nothing is written.
			if (((current ^ style) & mask) != 0)
				SetWindowLongCheckUnicode(hWnd, GWL_STYLE, (IntPtr)((style & mask) | (current & ~mask)));
			return result;
		}

		internal static bool GetWindowInfo(IntPtr hWnd, out WINDOWINFO info)
		{
			info = new WINDOWINFO();
			// GetWindowInfo fails unless cbSize holds the structure size.
			info.cbSize = Marshal.SizeOf(typeof(WINDOWINFO));
			return APIGetWindowInfo(hWnd, ref info);
		}

		internal static ScrollType GetScrollType(IntPtr hWnd)
		{
			RECT rect;
			GetWindowRect(hWnd, out rect);
			// Taller than wide means vertical; a square window counts as horizontal.
			return (rect.Bottom - rect.Top) > (rect.Right - rect.Left) ? ScrollType.vertical : ScrollType.horizontal;
		}

		internal static IntPtr GetMainHandle(IntPtr hWnd)
		{
			return GetAncestor(hWnd, GetAncestorFlags.GetRoot);
		}

		/// <summary>
		/// Makes a window lay out its children again by widening it one pixel and setting the old
		/// size back.
		/// </summary>
		internal static void RefreshWindowThroughDistortion(IntPtr hWnd)
		{
			RECT rect;
			GetWindowRect(hWnd, out rect);
			int flags = SWP_NOMOVE | SWP_NOZORDER | SWP_NOACTIVATE;
			// Example: a 200 by 100 window is resized to 201 by 100 and then back to 200 by 100;
			// position, z-order and activation stay untouched.
			SetWindowPos(hWnd, IntPtr.Zero, 0, 0, rect.Right - rect.Left + 1, rect.Bottom - rect.Top, flags);
			SetWindowPos(hWnd, IntPtr.Zero, 0, 0, rect.Right - rect.Left, rect.Bottom - rect.Top, flags);
		}
		#endregion Window helpers

		#region Rectangles and points
		internal static Rectangle GetWindowRect(IntPtr hWnd)
		{
			RECT rect;
			GetWindowRect(hWnd, out rect);
			return GetNetRect(rect);
		}

		/// <summary>
		/// The window rectangle in the client coordinates of relativeTo (screen when zero).
		/// </summary>
		internal static Rectangle GetWindowRect(IntPtr hWnd, IntPtr relativeTo)
		{
			RECT rect;
			GetWindowRect(hWnd, out rect);
			// A zero source means screen coordinates; the count of 2 treats the RECT as its two
			// corner points.
			MapWindowPoints(IntPtr.Zero, relativeTo, ref rect, 2);
			return GetNetRect(rect);
		}

		/// <summary>
		/// The client area of hWnd in the client coordinates of relativeTo (screen when zero).
		/// </summary>
		internal static Rectangle GetClientPos(IntPtr hWnd, IntPtr relativeTo)
		{
			RECT rect;
			GetClientRect(hWnd, out rect);
			// GetClientRect gives a rectangle at 0,0 in hWnd's own client coordinates, so the
			// mapping starts from hWnd.
			MapWindowPoints(hWnd, relativeTo, ref rect, 2);
			return GetNetRect(rect);
		}

		internal static void RectToWindowPos(Rectangle rect, ref WINDOWPOS pos)
		{
			pos.x = rect.X;
			pos.y = rect.Y;
			pos.cx = rect.Width;
			pos.cy = rect.Height;
		}

		internal static void WindowPosToRect(WINDOWPOS pos, ref RECT rect)
		{
			rect.Left = pos.x;
			rect.Top = pos.y;
			// Right and Bottom are exclusive: x 10 with cx 5 gives Right 15.
			rect.Right = pos.x + pos.cx;
			rect.Bottom = pos.y + pos.cy;
		}

		internal static Rectangle GetNetRect(RECT rect)
		{
			// FromLTRB derives width and height as Right minus Left and Bottom minus Top.
			return Rectangle.FromLTRB(rect.Left, rect.Top, rect.Right, rect.Bottom);
		}

		internal static POINT GetApiPoint(int x, int y)
		{
			POINT pt;
			pt.X = x;
			pt.Y = y;
			return pt;
		}
		#endregion Rectangles and points

		#region Text and fonts
		internal static void TextExtent(string text, Graphics g, Font font, out Size size)
		{
			// Size.Empty leaves the width unbounded, and NoPadding drops the extra margins
			// TextRenderer adds by default.
			size = TextRenderer.MeasureText(g, text, font, Size.Empty, TextFormatFlags.SingleLine | TextFormatFlags.NoPadding);
		}

		/// <summary>
		/// The system's non-client font (ncMenuFont is the menu font) with the given weight.
		/// </summary>
		internal static LOGFONT GetSystemFont(NCFont font, LogFontStyles weight)
		{
			LOGFONT logFont = new LOGFONT();
			// The temporary Font is disposed once its LOGFONT has been copied out.
			using (Font systemFont = SystemFonts.GetFontByName(font.ToString().Substring(2)))
				systemFont.ToLogFont(logFont);
			// Overrides the system font's weight with the requested one.
			logFont.lfWeight = (int)weight;
			return logFont;
		}
		#endregion Text and fonts

		#region Modules
		/// <summary>
		/// The file of a loaded module; a zero handle names the process's executable.
		/// </summary>
		internal static string GetModuleFileName(IntPtr hModule)
		{
			// The zero handle is answered from the process's main module.
			if (hModule == IntPtr.Zero)
				return Process.GetCurrentProcess().MainModule.FileName;
			// A path longer than 1024 characters comes back truncated.
			StringBuilder name = new StringBuilder(1024);
			APIGetModuleFileName(hModule, name, name.Capacity);
			return name.ToString();
		}
		#endregion Modules
	}
	#endregion WindowsAPI

	#region Constants
	/// <summary>
	/// Repeats some WindowsAPI values; WM_KEYFIRST and WM_KEYLAST bound the keyboard messages, a
	/// range suited to PreProcessMessages.
	/// </summary>
	internal static class Constants
	{
		internal const int SWP_NOSIZE = 0x1, SWP_NOMOVE = 0x2, SWP_SHOWWINDOW = 0x40, SWP_HIDEWINDOW = 0x80, GWL_ID = -12;
		internal const int WM_ACTIVATE = 0x06, WM_SETFOCUS = 0x07, WM_KILLFOCUS = 0x08, WM_MOUSEACTIVATE = 0x21, WM_KEYFIRST = 0x100,
			WM_KEYLAST = 0x109, WM_ENTERIDLE = 0x121, WM_LBUTTONDOWN = 0x201, MK_LBUTTON = 0x1;
	}
	#endregion Constants

	#region XLAPIWindows
	/// <summary>
	/// Class names of the host windows.
	/// </summary>
	internal static class XLAPIWindows
	{
		/// <summary>
		/// Compared for exact equality with the result of GetClassName, so spelling and case must
		/// match the system's class names.
		/// </summary>
		internal const string CLASS_XLMAIN = "XLMAIN", CLASS_XLDESK = "XLDESK", CLASS_EXCEL2 = "EXCEL2", CLASS_EXCEL6 = "EXCEL6", CLASS_EXCEL7 = "EXCEL7", CLASS_EXCEL_LESS = "EXCEL<";
		internal const string CLASS_MSOCOMMANDBAR = "MsoCommandBar", CLASS_MSOCOMMANDBARPOPUP = "MsoCommandBarPopup", CLASS_NETUIHWND = "NetUIHWND", CLASS_NUIPANE = "NUIPane";
		internal const string CLASS_OPUSAPP = "OpusApp", CLASS_RCTRLRENWND = "rctrl_renwnd32", CLASS_AFXWNDW = "AfxWndW";
	}
	#endregion XLAPIWindows

	#region ObdelixMarshal
	internal static class ObdelixMarshal
	{
		/// <summary>
		/// Marshal.PtrToStructure copies the WINDOWPOS, so changes to the returned value do not
		/// reach the system unless written back to the pointer.
		/// </summary>
		internal static WindowsAPI.WINDOWPOS PtrToWINDOWPOS(IntPtr ptr)
		{
			return (WindowsAPI.WINDOWPOS)Marshal.PtrToStructure(ptr, typeof(WindowsAPI.WINDOWPOS));
		}
	}
	#endregion ObdelixMarshal
}
