using System;
using System.Runtime.InteropServices;
using ObroVik.Extensions;

namespace ObroVik.OL
{
	#region ObdelixAppScrollWindow
	/// <summary>
	/// Subclasses a scroll bar of an Outlook 2010 window that holds a pane. Outlook places its
	/// scroll bars for the size it gave the window, not for the smaller area the pane leaves, so
	/// every move of the bar is kept inside its parent's client area: a vertical bar stays at the
	/// right edge, a horizontal one at the bottom, neither longer than the area.
	/// </summary>
	internal class ObdelixAppScrollWindow : WindowsAPI.CustomSubclass
	{
		internal ObdelixAppScrollWindow()
		{
			OnCallRetWndProc += new WindowsAPI.CustomWindowProc(DoScrollWindowProc);
		}

		private IntPtr DoScrollWindowProc(IntPtr hwnd, int uMsg, IntPtr wParam, IntPtr lParam, ref bool handled)
		{
			if (uMsg == WindowsAPI.WM_WINDOWPOSCHANGING && lParam != IntPtr.Zero)
			{
				WindowsAPI.WINDOWPOS pos = ObdelixMarshal.PtrToWINDOWPOS(lParam);
				WindowsAPI.RECT client;
				if ((pos.flags & (WindowsAPI.SWP_NOSIZE | WindowsAPI.SWP_NOMOVE)) == 0 &&
					WindowsAPI.GetClientRect(WindowsAPI.GetParent(hwnd), out client))
				{
					if (pos.cy > pos.cx) // vertical
					{
						pos.cy = Math.Min(pos.cy, client.Bottom - pos.y);
						if (pos.x + pos.cx > client.Right)
							pos.x = client.Right - pos.cx;
					}
					else
					{
						pos.cx = Math.Min(pos.cx, client.Right - pos.x);
						if (pos.y + pos.cy > client.Bottom)
							pos.y = client.Bottom - pos.cy;
					}
					Marshal.StructureToPtr(pos, lParam, false);
				}
			}
			// The bar's own procedure always handles the message, with the bounds corrected.
			return IntPtr.Zero;
		}
	}
	#endregion ObdelixAppScrollWindow
}
