using System;

namespace ObroVik.OL
{
	#region AuditKey
	internal enum AuditKeyState { csReleased, csPressed }

	/// <summary>
	/// The state of one key as OBDELIXAuditKeys reads it.
	/// </summary>
	internal struct AuditKey
	{
		internal bool EnableAction;
		internal AuditKeyState State;
	}
	#endregion AuditKey

	#region TrackWindowState
	/// <summary>
	/// The state of a tracked host pane: not shown, shown minimized, shown.
	/// </summary>
	internal enum TrackWindowState { Off, Minimize, Normal }
	#endregion TrackWindowState

	#region IProcessHookEvent
	/// <summary>
	/// An object the Outlook message hook tells about the lifetime, show and move messages of one
	/// window (WindowHandle), or of every window when WindowHandle is zero; the hook drops it once
	/// StopWatch is set.
	/// </summary>
	internal interface IProcessHookEvent
	{
		IntPtr WindowHandle { get; }
		bool StopWatch { get; }
		void ProcessHookEvent(IntPtr hWnd, int message, IntPtr wParam, IntPtr lParam);
	}
	#endregion IProcessHookEvent
}
