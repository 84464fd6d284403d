/*
 * Locates and classifies the panes of a v2010-style explorer window for tracking. InitTrackWindows
 * searches the main window for a navigation pane, reading pane and to-do bar not yet tracked. For
 * each one it builds a WINDOWPOS from the pane's visibility and its rectangle relative to the main
 * window, registers it through Add with the matching track type, and then runs the base
 * initialization. TryAddTrack classifies a single new handle by the same class names and control
 * IDs.
 */
using System;

namespace ObroVik.Extensions
{
	internal class TrackExplorer2010 : TrackExplorer
	{
		#region Ctor
		internal TrackExplorer2010(TrackWindows _owner, IntPtr _handle)
			: base(_owner, _handle)
		{
		}
		#endregion Ctor

		#region Methods
		internal override void InitTrackWindows(bool updateState)
		{
			WindowsAPI.WINDOWPOS wPos = new WindowsAPI.WINDOWPOS();
			IntPtr aTrackHandle = IntPtr.Zero;
			if (this.navigationPane == null)
			{
				//	"NetUINativeHWNDHost", ControlId == 103
				aTrackHandle = Utils.FindChildWindowWithControlID(this.MainHandle, String.Empty,
					"NetUINativeHWNDHost", String.Empty, false, 103);
				if (aTrackHandle != IntPtr.Zero)
				{
					// Flags are reset for each pane because wPos is reused; SWP_SHOWWINDOW marks a
					// pane that is visible at start.
					wPos.flags = 0;
					if (WindowsAPI.CheckVisibleStyle(aTrackHandle))
						wPos.flags |= WindowsAPI.SWP_SHOWWINDOW;
					WindowsAPI.RectToWindowPos(WindowsAPI.GetWindowRect(aTrackHandle, this.MainHandle), ref wPos);
					this.navigationPane = this.Add(aTrackHandle, ref wPos, typeof(OLNavigationPaneTrackWindow));
				}
			}
			if (this.readingPane == null)
			{
				//	"rctrl_renwnd32"
				aTrackHandle = Utils.FindAnyChildWindow(this.MainHandle, String.Empty, XLAPIWindows.CLASS_RCTRLRENWND, false);
				if (aTrackHandle != IntPtr.Zero)
				{
					wPos.flags = 0;
					if (WindowsAPI.CheckVisibleStyle(aTrackHandle))
						wPos.flags |= WindowsAPI.SWP_SHOWWINDOW;
					WindowsAPI.RectToWindowPos(WindowsAPI.GetWindowRect(aTrackHandle, this.MainHandle), ref wPos);
					this.readingPane = this.Add(aTrackHandle, ref wPos, typeof(OLReadingPaneTrackWindow));
				}
			}
			if (this.todoBar == null)
			{
				// ControlId == 104
				int idToFind = (this.owner.HostVersion == OBDELIXHostVersion.v2010) ? 104 : 0;
				aTrackHandle = Utils.FindChildWindowWithControlID(this.MainHandle, String.Empty,
					"NetUINativeHWNDHost", String.Empty, false, idToFind);
				if (aTrackHandle != IntPtr.Zero)
				{
					wPos.flags = 0;
					if (WindowsAPI.CheckVisibleStyle(aTrackHandle))
						wPos.flags |= WindowsAPI.SWP_SHOWWINDOW;
					WindowsAPI.RectToWindowPos(WindowsAPI.GetWindowRect(aTrackHandle, this.MainHandle), ref wPos);
					this.todoBar = this.Add(aTrackHandle, ref wPos, typeof(OLTodoBarTrackWindow));
				}
			}
			base.InitTrackWindows(updateState);
		}

		protected override TrackWindow TryAddTrack(IntPtr trackHandle, ref WindowsAPI.WINDOWPOS wPos)
		{
			TrackWindow RetVal = null;
			String sClassName = WindowsAPI.GetClassName(trackHandle);
			if (sClassName == XLAPIWindows.CLASS_RCTRLRENWND)
			{
				// A reading pane counts only when it is a direct child of the main window.
				if (WindowsAPI.GetParent(trackHandle) == this.mainHandle)
					RetVal = this.Add(trackHandle, ref wPos, typeof(OLReadingPaneTrackWindow));
			}
			else if (sClassName == "NetUINativeHWNDHost")
			{
				// IDs 103, 104 and 0 match the lookups in InitTrackWindows; any other ID or class
				// leaves the result null.
				int ID = (int)WindowsAPI.GetWindowLongCheckUnicode(trackHandle, WindowsAPI.GWL_ID);
				if (ID == 103)
					RetVal = this.Add(trackHandle, ref wPos, typeof(OLNavigationPaneTrackWindow));
				else if ((ID == 104) || (ID == 0))
					RetVal = this.Add(trackHandle, ref wPos, typeof(OLTodoBarTrackWindow));
			}
			return RetVal;
		}


		#endregion Methods
	}
}
