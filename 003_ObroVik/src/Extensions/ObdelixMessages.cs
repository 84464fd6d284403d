using System;

namespace ObroVik.Extensions
{
	#region Message ids
	/// <summary>
	/// Private messages between the forms, containers, subclassed host windows and the receiver
	/// window; they sit in the WM_APP range, which no system or host message uses.
	/// </summary>
	internal enum SubclassMessages
	{
		msgExists = 0x8000 + 0x100, msgExistsLayout, msgObdelixCommand, msgObdelixManagerCommand, msgObdelixCloseButtonClick,
		msgRedesignSupport, msgSupportMinimize, msgShowFloating, msgHideFloating, msgContainerShowFloating, msgContainerHideFloating,
		msgSetFloatingPos, msgGetAppWindowPos, msgContainerRefresh, msgDragOverMinimized, msgHideAllRegionForms,
		msgHostVisibleChanging, msgReadingPaneShow, msgReadingPaneHide, msgReadingPaneMinimize,
	}

	/// <summary>
	/// Messages the Outlook hooks post to the receiver window about the host's own panes.
	/// </summary>
	internal enum WatchEngineMessages
	{
		msgBackStageShow = 0x8000 + 0x200, msgWindowEngineHide, msgShowChildWindowMessage, msgReadingPaneMove,
		msgNavigationPaneShow, msgNavigationPaneHide, msgNavigationPaneMinimize, msgTodoBarShow, msgTodoBarHide, msgTodoBarMinimize,
	}

	internal enum OBDELIXWindowsMessageID
	{
		WM_DESTROY = 0x02, WM_SETFOCUS = 0x07, WM_KILLFOCUS = 0x08, WM_CLOSE = 0x10, WM_SHOWWINDOW = 0x18,
		WM_WINDOWPOSCHANGING = 0x46, WM_WINDOWPOSCHANGED = 0x47, WM_NCDESTROY = 0x82, WM_EXITSIZEMOVE = 0x232,
	}
	#endregion Message ids

	#region ObdelixMessageReceiver
	internal delegate IntPtr ObdelixMessageHandler(IntPtr wParam, IntPtr lParam);

	/// <summary>
	/// One message the receiver window answers and the handler whose result it returns.
	/// </summary>
	internal class ObdelixMessageReceiver
	{
		#region Fields
		private int fMessage;
		private ObdelixMessageHandler fHandler;
		#endregion Fields

		internal ObdelixMessageReceiver(int message, ObdelixMessageHandler handler)
		{
			fMessage = message;
			fHandler = handler;
		}

		internal int Message
		{
			get { return fMessage; }
		}

		internal ObdelixMessageHandler Handler
		{
			get { return fHandler; }
		}
	}
	#endregion ObdelixMessageReceiver

	#region ObdelixMessageExtensions
	internal static class ObdelixMessageExtensions
	{
		internal static bool PostMessage(this SubclassMessages msg, IntPtr hWnd, IntPtr wParam, IntPtr lParam)
		{
			return WindowsAPI.PostMessage(hWnd, (int)msg, wParam, lParam);
		}

		internal static IntPtr SendMessage(this SubclassMessages msg, IntPtr hWnd, IntPtr wParam, IntPtr lParam)
		{
			return WindowsAPI.SendMessage(hWnd, (int)msg, wParam, lParam);
		}

		internal static ObdelixMessageReceiver GetReceiver(this SubclassMessages msg, ObdelixMessageHandler handler)
		{
			return new ObdelixMessageReceiver((int)msg, handler);
		}

		internal static bool PostMessage(this WatchEngineMessages msg, IntPtr hWnd, IntPtr wParam, IntPtr lParam)
		{
			return WindowsAPI.PostMessage(hWnd, (int)msg, wParam, lParam);
		}

		internal static IntPtr SendMessage(this WatchEngineMessages msg, IntPtr hWnd, IntPtr wParam, IntPtr lParam)
		{
			return WindowsAPI.SendMessage(hWnd, (int)msg, wParam, lParam);
		}
	}
	#endregion ObdelixMessageExtensions

	#region Enums
	internal static class Enums
	{
		/// <summary>
		/// Commands (wParam of msgObdelixCommand) the hooks send to the receiver window: the host
		/// window was activated (lParam its handle) and a command bar needs its form refreshed
		/// (lParam the bar).
		/// </summary>
		internal enum ADXXCommands { ADXXC_GETXLHANDLEMESSAGEID = 355, ADXXC_UPDATEFORM = 377 }
		internal enum RetVal { OK = 1 }
	}
	#endregion Enums
}
