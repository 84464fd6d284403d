using System;
using System.Drawing;
using System.Windows.Forms;

namespace ObroVik.Extensions
{
	/// <summary>
	/// Moves the splitter of a pane with the mouse. In the traverse motion the pane follows the
	/// mouse; in the frame motion a reversible frame follows it and the pane is sized on release.
	/// Points come in window coordinates of the container.
	/// </summary>
	internal class ObdelixSplitterRuler
	{
		#region ObdelixSplitterRuler members

		private OBDELIXContainerControl fOwner = null;
		private Rectangle fSplitBounds;
		private Point fWindowOrigin;
		private Point fStartPos;
		private Point fLastPos;
		private bool fTracking = false;
		private bool fFrameDrawn = false;
		private bool fHorizontalMove = false;

		#endregion ObdelixSplitterRuler members

		internal ObdelixSplitterRuler(OBDELIXContainerControl owner, Rectangle splitBounds)
		{
			fOwner = owner;
			fSplitBounds = splitBounds;
			switch (owner.FormLayout)
			{
				case OBDELIXWindowLayout.Left:
				case OBDELIXWindowLayout.Right:
				case OBDELIXWindowLayout.DockLeft:
				case OBDELIXWindowLayout.DockRight:
					fHorizontalMove = true;
					break;
			}
		}

		public void Dispose()
		{
			if (fFrameDrawn)
				DrawFrame();
			fTracking = false;
		}

		private Point ToScreen(Point pt)
		{
			Rectangle r = WindowsAPI.GetWindowRect(fOwner.Handle);
			return new Point(pt.X + r.Left, pt.Y + r.Top);
		}

		private void DrawFrame()
		{
			// Drawn twice at the same place the reversible frame is gone again.
			Rectangle r = fSplitBounds;
			r.Offset(fWindowOrigin);
			if (fHorizontalMove)
				r.Offset(fLastPos.X - fStartPos.X, 0);
			else
				r.Offset(0, fLastPos.Y - fStartPos.Y);
			ControlPaint.FillReversibleRectangle(r, Color.Black);
			fFrameDrawn = !fFrameDrawn;
		}

		private void MoveSplitter(Point from, Point to)
		{
			int dx = fHorizontalMove ? to.X - from.X : 0;
			int dy = fHorizontalMove ? 0 : to.Y - from.Y;
			if (dx != 0 || dy != 0)
				fOwner.PostObdelixRefresh(dx, dy, true, IntPtr.Zero);
		}

		internal void DoMouseDown(MouseButtons b, Point pt)
		{
			fWindowOrigin = WindowsAPI.GetWindowRect(fOwner.Handle).Location;
			fStartPos = ToScreen(pt);
			fLastPos = fStartPos;
			fTracking = true;
		}

		internal void DoMouseMove(MouseButtons b, Point pt)
		{
			if (!fTracking) return;
			Point pos = ToScreen(pt);
			if (fOwner.GetSplitMotion() == ObdelixSplitMotion.traverse)
			{
				MoveSplitter(fLastPos, pos);
				fLastPos = pos;
			}
			else
			{
				if (fFrameDrawn)
					DrawFrame();
				fLastPos = pos;
				DrawFrame();
			}
		}

		internal void DoMouseUp(MouseButtons b, Point pt)
		{
			if (!fTracking) return;
			fTracking = false;
			Point pos = ToScreen(pt);
			if (fOwner.GetSplitMotion() == ObdelixSplitMotion.traverse)
				MoveSplitter(fLastPos, pos);
			else
			{
				if (fFrameDrawn)
					DrawFrame();
				MoveSplitter(fStartPos, pos);
			}
			fLastPos = pos;
		}
	}

	/// <summary>
	/// Picture of a dragged form that follows the mouse. A drag panel marks the side of the host
	/// window under the mouse; on release the form is dropped there.
	/// </summary>
	internal class ObdelixRegionDragContainer : ObdelixRegionShadowForm
	{
		#region ObdelixRegionDragContainer members

		private static readonly IntPtr HWND_TOPMOST = new IntPtr(-1);
		private OBDELIXContainerControl fOwner = null;
		private IntPtr fContainedForm = IntPtr.Zero;
		private ObdelixRegionDragPanel fDragPanel = null;
		private Rectangle fFormBounds;
		private bool fDropFound = false;
		private OBDELIXWindowLayout fDropLayout = OBDELIXWindowLayout.Left;

		#endregion ObdelixRegionDragContainer members

		internal ObdelixRegionDragContainer(OBDELIXContainerControl owner, IntPtr containedForm)
			: base()
		{
			fOwner = owner;
			fContainedForm = containedForm;
			fFormBounds = WindowsAPI.GetWindowRect(containedForm);
			Bitmap picture = new Bitmap(Math.Max(1, fFormBounds.Width), Math.Max(1, fFormBounds.Height));
			using (Graphics g = Graphics.FromImage(picture))
				g.CopyFromScreen(fFormBounds.Location, Point.Empty, picture.Size);
			BackgroundImage = picture;
			FormBorderStyle = FormBorderStyle.None;
			StartPosition = FormStartPosition.Manual;
			Opacity = 0.7;
			fDragPanel = new ObdelixRegionDragPanel(this);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (fDragPanel != null)
				{
					fDragPanel.Dispose();
					fDragPanel = null;
				}
				if (BackgroundImage != null)
				{
					BackgroundImage.Dispose();
					BackgroundImage = null;
				}
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Moves the picture by the mouse offset from where the drag started and marks the drop side.
		/// </summary>
		internal void MousePassing(Point offset)
		{
			Rectangle r = fFormBounds;
			r.Offset(offset);
			WindowsAPI.SetWindowPosAndRestoreStyle(ObdelixHandle, HWND_TOPMOST, r.Left, r.Top, r.Width, r.Height,
				WindowsAPI.SWP_SHOWWINDOW | WindowsAPI.SWP_NOACTIVATE);
			Rectangle drop;
			fDropFound = FindDropLayout(Cursor.Position, out fDropLayout, out drop);
			if (fDropFound)
				fDragPanel.SetPosition(drop.Left, drop.Top, drop.Width, drop.Height);
			else
				HidePanel();
		}

		private void HidePanel()
		{
			if (fDragPanel != null && WindowsAPI.IsWindowVisible(fDragPanel.ObdelixHandle))
				WindowsAPI.SetWindowPosAndRestoreStyle(fDragPanel.ObdelixHandle, IntPtr.Zero, 0, 0, 0, 0,
					WindowsAPI.SWP_HIDEWINDOW | WindowsAPI.SWP_NOMOVE | WindowsAPI.SWP_NOSIZE | WindowsAPI.SWP_NOZORDER | WindowsAPI.SWP_NOACTIVATE);
		}

		/// <summary>
		/// The side of the host window nearest to the point; the panel covers as much of that
		/// side as the pane needs now, at most half the window. False outside the host window.
		/// </summary>
		private bool FindDropLayout(Point pt, out OBDELIXWindowLayout layout, out Rectangle drop)
		{
			layout = OBDELIXWindowLayout.Left;
			drop = Rectangle.Empty;
			if (fOwner.AppWindow == null) return false;
			Rectangle host = WindowsAPI.GetWindowRect(fOwner.AppWindow.Handle);
			if (!host.Contains(pt)) return false;
			Size required = new Size();
			fOwner.GetRequiredSize(ref required);
			int extent = Math.Max(required.Width, required.Height);
			int width = extent > 0 ? Math.Min(extent, host.Width / 2) : host.Width / 3;
			int height = extent > 0 ? Math.Min(extent, host.Height / 2) : host.Height / 3;
			int left = pt.X - host.Left;
			int right = host.Right - pt.X;
			int top = pt.Y - host.Top;
			int bottom = host.Bottom - pt.Y;
			int min = Math.Min(Math.Min(left, right), Math.Min(top, bottom));
			if (min == left)
				drop = new Rectangle(host.Left, host.Top, width, host.Height);
			else if (min == right)
			{
				layout = OBDELIXWindowLayout.Right;
				drop = new Rectangle(host.Right - width, host.Top, width, host.Height);
			}
			else if (min == top)
			{
				layout = OBDELIXWindowLayout.Top;
				drop = new Rectangle(host.Left, host.Top, host.Width, height);
			}
			else
			{
				layout = OBDELIXWindowLayout.Bottom;
				drop = new Rectangle(host.Left, host.Bottom - height, host.Width, height);
			}
			return true;
		}

		/// <summary>
		/// Ends the drag: hides the picture and drops the form on the marked side, when that side
		/// is not the one the form is on.
		/// </summary>
		internal void DoMouseSelect(object a, object b)
		{
			HidePanel();
			Visible = false;
			if (fDropFound && fDropLayout != fOwner.FormLayout && fOwner.Owner != null)
				fOwner.Owner.ObdelixDropForm(fContainedForm, fDropLayout);
		}
	}
}
