/*
 * Models each tracked pane as a small state machine that turns size, position and visibility
 * changes into notifications to the receiver window. UpdateParams folds a WINDOWPOS into the
 * stored position and the Visible and Minimize flags. UpdateState then derives Off, Minimize or
 * Normal, and the State setter calls SetState only on a change, which picks the show, hide or
 * minimize message from the old and new state. Subclasses choose the messages and may redefine
 * what counts as empty or minimized.
 */
using System;
using ObroVik.OL;

namespace ObroVik.Extensions
{
	// base for all classes that track small windows
	internal class TrackWindow
	{
		#region Fields
		private bool visible = false;
		private bool minimize = false;

		protected WindowsAPI.WINDOWPOS position = new WindowsAPI.WINDOWPOS();
		protected IntPtr handle = IntPtr.Zero;
		protected IntPtr rcvHandle = IntPtr.Zero;
		protected IntPtr mainHandle = IntPtr.Zero; // root ancestor of handle
		protected bool updating = false;
		protected TrackWindowState state = TrackWindowState.Off;
		protected ObdelixItemType itemType = ObdelixItemType.OlUnknown;
		#endregion Fields

		#region Ctor
		/// <summary>
		/// A new window starts Off whatever its flags, so no message is sent until UpdateState
		/// runs.
		/// </summary>
		internal TrackWindow(IntPtr trackHandle, ref WindowsAPI.WINDOWPOS pos, ObdelixItemType trackItemType)
		{
			this.handle = trackHandle;
			this.itemType = trackItemType;
			this.rcvHandle = ADXOLHook.Instance.ReceiverHandle;
			this.mainHandle = WindowsAPI.GetAncestor(this.handle, WindowsAPI.GetAncestorFlags.GetRoot);
			this.position = pos;
			if ((pos.flags & WindowsAPI.SWP_SHOWWINDOW) > 0)
				this.visible = true;
			this.minimize = this.CheckMinimize();
		}
		#endregion Ctor

		#region Methods
		/// <summary>
		/// Forces Off through the normal transition, so a Normal or Minimize window sends its hide
		/// message.
		/// </summary>
		internal void Dispose()
		{
			this.Visible = false;
			this.UpdateState();
		}
		#endregion Methods

		#region Properties
		internal IntPtr Handle
		{
			get { return handle; }
		}
		internal TrackWindowState State
		{
			get { return state; }
			set
			{
				if (state != value)
				{
					// SetState runs before state is assigned, so overrides still see the old
					// state; the reading pane uses this to send no minimize message when coming
					// from Off.
					this.SetState(value);
					state = value;
				}
			}
		}
		private void SetState(TrackWindowState value)
		{
			// To Normal from Off or Minimize sends show(true), to Off sends show(false), and to
			// Minimize from Off or Normal sends the minimize message.
			switch (this.state)
			{
				case TrackWindowState.Off:
					switch (value)
					{
						case TrackWindowState.Minimize:
							this.DoMinimizeMessage();
							break;
						case TrackWindowState.Normal:
							this.DoShowMessage(true);
							break;
					}
					break;
				case TrackWindowState.Minimize:
					switch (value)
					{
						case TrackWindowState.Off:
							this.DoShowMessage(false);
							break;
						case TrackWindowState.Normal:
							this.DoShowMessage(true);
							break;
					}
					break;
				case TrackWindowState.Normal:
					switch (value)
					{
						case TrackWindowState.Minimize:
							this.DoMinimizeMessage();
							break;
						case TrackWindowState.Off:
							this.DoShowMessage(false);
							break;
					}
					break;
			}
		}
		/// <summary>
		/// Off when empty or hidden, otherwise Minimize or Normal by the minimize flag; a visible
		/// 300 by 40 window gives Minimize here.
		/// </summary>
		internal void UpdateState()
		{
			TrackWindowState aState = TrackWindowState.Off;
			if (!this.IsEmpty())
			{
				if (this.visible)
					aState = this.minimize ? TrackWindowState.Minimize : TrackWindowState.Normal;
			}
			this.State = aState;
		}
		internal bool Visible
		{
			get { return visible; }
			// These setters send nothing; UpdateState must follow for any message to go out.
			set { if (visible != value) visible = value; }
		}
		internal bool Minimize
		{
			get { return minimize; }
			set { if (minimize != value) minimize = value; }
		}
		#endregion Properties

		#region Core Methods
		protected virtual bool CheckMinimize()
		{
			// Either side under 50 counts as minimized.
			return (this.position.cx < 50) || (this.position.cy < 50);
		}

		internal virtual bool IsEmpty()
		{
			// Empty unless both width and height are positive.
			return !((this.position.cx > 0) && (this.position.cy > 0));
		}
		internal void UpdateParams(ref WindowsAPI.WINDOWPOS wPos)
		{
			// The updating flag makes a nested call return at once.
			if (updating)
				return;
			updating = true;
			try
			{
				bool moving = ((wPos.flags & WindowsAPI.SWP_NOMOVE) == 0);
				bool sizing = ((wPos.flags & WindowsAPI.SWP_NOSIZE) == 0);
				if ((wPos.flags & WindowsAPI.SWP_SHOWWINDOW) > 0)
					Visible = true;
				if ((wPos.flags & WindowsAPI.SWP_HIDEWINDOW) > 0)
					Visible = false;
				// Position and Minimize are refreshed only when SWP_NOMOVE or SWP_NOSIZE is clear;
				// a pure show or hide changes only Visible. State is not recomputed here, so
				// callers follow with UpdateState.
				if (moving || sizing)
				{
					// A move message goes out when x or y changes.
					if ((position.x != wPos.x) || (position.y != wPos.y))
					{
						// Stored 10,10 and new 20,10 for a visible 300 by 200 window sends a move;
						// a size-only change at the same x and y sends none.
						if (this.Visible && (wPos.cx > 0) && (wPos.cy > 0))
							this.DoMoveMessage();
					}
					this.position = wPos;
					Minimize = this.CheckMinimize();
				}
			}
			finally
			{
				updating = false;
			}
		}
		protected virtual void DoShowMessage(bool visibleState)
		{
		}
		protected virtual void DoMinimizeMessage()
		{
		}
		protected virtual void DoMoveMessage()
		{
		}
		#endregion Core Methods
	}	

	internal class OLReadingPaneTrackWindow : TrackWindow
	{
		internal OLReadingPaneTrackWindow(IntPtr trackHandle, ref WindowsAPI.WINDOWPOS pos)
			: base(trackHandle, ref pos, ObdelixItemType.OlReadingPane)
		{ }

		/// <summary>
		/// Show is posted, while hide and minimize are sent; the item type travels as lParam.
		/// </summary>
		protected override void DoShowMessage(bool visibleState)
		{
			if (visibleState)
				SubclassMessages.msgReadingPaneShow.PostMessage(this.rcvHandle, this.mainHandle, (IntPtr)(int)this.itemType);
			else
				SubclassMessages.msgReadingPaneHide.SendMessage(this.rcvHandle, this.mainHandle, (IntPtr)(int)this.itemType);
		}
		protected override void DoMoveMessage()
		{
			// The move message carries this pane's handle instead of its item type.
			WatchEngineMessages.msgReadingPaneMove.PostMessage(this.rcvHandle, this.mainHandle, this.Handle);
		}
		protected override void DoMinimizeMessage()
		{
			if (state != TrackWindowState.Off)
				SubclassMessages.msgReadingPaneMinimize.SendMessage(this.rcvHandle, this.mainHandle, (IntPtr)(int)this.itemType);
		}
	}

	internal class OLNavigationPaneTrackWindow : TrackWindow
	{
		internal OLNavigationPaneTrackWindow(IntPtr trackHandle, ref WindowsAPI.WINDOWPOS pos)
			: base(trackHandle, ref pos, ObdelixItemType.OlNavigationPane)
		{ }

		protected override void DoShowMessage(bool visibleState)
		{
			if (visibleState)
				WatchEngineMessages.msgNavigationPaneShow.PostMessage(this.rcvHandle, this.mainHandle, (IntPtr)(int)this.itemType);
			else
				WatchEngineMessages.msgNavigationPaneHide.SendMessage(this.rcvHandle, this.mainHandle, (IntPtr)(int)this.itemType);
		}
		protected override void DoMinimizeMessage()
		{
			WatchEngineMessages.msgNavigationPaneMinimize.SendMessage(this.rcvHandle, this.mainHandle, (IntPtr)(int)this.itemType);
		}
	}

	internal class OLTodoBarTrackWindow : TrackWindow
	{
		internal OLTodoBarTrackWindow(IntPtr trackHandle, ref WindowsAPI.WINDOWPOS pos)
			: base(trackHandle, ref pos, ObdelixItemType.OlTodoBar)
		{ }

		protected override void DoShowMessage(bool visibleState)
		{
			if (visibleState)
				WatchEngineMessages.msgTodoBarShow.PostMessage(this.rcvHandle, this.mainHandle, (IntPtr)(int)this.itemType);
			else
				WatchEngineMessages.msgTodoBarHide.SendMessage(this.rcvHandle, this.mainHandle, (IntPtr)(int)this.itemType);
		}
		protected override void DoMinimizeMessage()
		{
			WatchEngineMessages.msgTodoBarMinimize.SendMessage(this.rcvHandle, this.mainHandle, (IntPtr)(int)this.itemType);
		}
		/// <summary>
		/// Only width decides, so a 300 by 40 to-do bar stays Normal.
		/// </summary>
		protected override bool CheckMinimize()
		{
			return (this.position.cx < 50);
		}
	}

	internal class OLInspectorTrackWindow : TrackWindow
	{
		internal OLInspectorTrackWindow(IntPtr trackHandle, ref WindowsAPI.WINDOWPOS pos, ObdelixItemType itemType)
			: base(trackHandle, ref pos, itemType)
		{
			this.itemType = itemType;
		}

		/// <summary>
		/// Never empty and never minimized, so the state follows visibility alone: Off or Normal.
		/// </summary>
		internal override bool IsEmpty()
		{
			return false;
		}
		protected override bool CheckMinimize()
		{
			return false;
		}
		protected override void DoShowMessage(bool visibleState)
		{
			if (visibleState)
				WatchEngineMessages.msgShowChildWindowMessage.SendMessage(this.rcvHandle, this.mainHandle, (IntPtr)(int)this.itemType);
			else
				WatchEngineMessages.msgWindowEngineHide.SendMessage(this.rcvHandle, this.mainHandle, (IntPtr)(int)this.itemType);
		}
		protected override void DoMinimizeMessage()
		{
		}
	}
}
