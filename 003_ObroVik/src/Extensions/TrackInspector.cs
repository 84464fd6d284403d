/*
 * Tracks the single inner window of an item window. InitTrackWindows finds the first child of
 * class CLASS_AFXWNDW, wraps it in an OLInspectorTrackWindow carrying the item type and adds it to
 * the windows list unless it is already tracked. RemoveTrack and Dispose send hide notifications
 * to the receiver handle taken from ADXOLHook.Instance.
 */
using System;

namespace ObroVik.Extensions
{
	internal class TrackInspector : TrackMainWindow
	{
		#region Fields
		private ObdelixItemType itemType = ObdelixItemType.OlUnknown;
		private TrackWindow inspectorWindow = null;
		private IntPtr rcvHandle = IntPtr.Zero;
		#endregion Fields

		#region Ctor
		internal TrackInspector(TrackWindows _owner, IntPtr _handle, ObdelixItemType _itemType)
			: base(_owner, _handle)
		{
			this.itemType = _itemType;
			// Read at construction, so an ADXOLHook must already exist.
			this.rcvHandle = ADXOLHook.Instance.ReceiverHandle;
		}
		#endregion Ctor

		#region Methods
		internal override void InitTrackWindows(bool updateState)
		{
			if (this.inspectorWindow == null)
			{
				IntPtr aInspectorHandle = Utils.FindAnyChildWindow(this.MainHandle, String.Empty, XLAPIWindows.CLASS_AFXWNDW, false);
				if (aInspectorHandle != IntPtr.Zero)
				{
					if (this.FindWindow(aInspectorHandle) == null)
					{
						WindowsAPI.WINDOWPOS wPos = new WindowsAPI.WINDOWPOS();
						wPos.flags = 0;
						if (WindowsAPI.CheckVisibleStyle(aInspectorHandle))
							wPos.flags |= WindowsAPI.SWP_SHOWWINDOW;
						WindowsAPI.RectToWindowPos(WindowsAPI.GetWindowRect(aInspectorHandle, this.MainHandle), ref wPos);
						this.inspectorWindow = new OLInspectorTrackWindow(aInspectorHandle, ref wPos, this.itemType);
						this.windows.Add(this.inspectorWindow);
						// With updateState the show notification goes out at once; otherwise the
						// window stays Off until a later UpdateState.
						if (updateState && this.inspectorWindow != null)
							this.inspectorWindow.UpdateState();
					}
				}
			}
		}

		/// <summary>
		/// Only the inspector window matches: it is hidden and updated first so its hide message is
		/// sent, then removed; any other handle returns false.
		/// </summary>
		internal override bool RemoveTrack(IntPtr handle)
		{
			if ((this.inspectorWindow != null) && (this.inspectorWindow.Handle == handle))
			{
				this.inspectorWindow.Visible = false;
				this.inspectorWindow.UpdateState();
				this.windows.Remove(this.inspectorWindow);
				this.inspectorWindow = null;
				return true;
			}
			return false;
		}

		internal override bool UpdateTrackParams(IntPtr handle, ref WindowsAPI.WINDOWPOS wPos)
		{
			return base.UpdateTrackParams(handle, ref wPos);
		}

		internal override void Dispose()
		{
			base.Dispose();
			WatchEngineMessages.msgWindowEngineHide.SendMessage(rcvHandle, mainHandle, IntPtr.Zero);
		}
		#endregion Methods
	}
}
