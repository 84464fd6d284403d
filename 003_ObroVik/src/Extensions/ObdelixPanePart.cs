using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace ObroVik.Extensions
{
	/// <summary>
	/// Result of a hit test on the container: the part under the point, or null.
	/// </summary>
	public class HitTestInfo
	{
		internal ObdelixPanePart Part = null;
	}

	/// <summary>
	/// A rectangle of the container (header, splitter, button, icon, caption, gallery item) that
	/// paints itself through the container's OnDraw* methods and answers the mouse.
	/// </summary>
	internal class ObdelixPanePart
	{
		#region ObdelixPanePart members

		internal enum PartKind { Main, Area, Header, Splitter, Control, Icon, Text, GalleryItem }

		private const int PartGap = 2;

		protected OBDELIXContainerControl fOwner;
		protected ObdelixPanePart fParent;
		internal List<ObdelixPanePart> fParts = new List<ObdelixPanePart>();
		internal PartKind fKind;
		internal OBDELIXDrawControlType fControlType = OBDELIXDrawControlType.Minimize;
		internal int fIndex;
		internal Rectangle fBounds = Rectangle.Empty;
		private OBDELIXDrawControlState fState = OBDELIXDrawControlState.Up;

		#endregion ObdelixPanePart members

		#region ObdelixPanePart construction/destruction

		internal ObdelixPanePart(OBDELIXContainerControl owner, ObdelixPanePart parent, PartKind kind, int index)
		{
			fOwner = owner;
			fParent = parent;
			fKind = kind;
			fIndex = index;
		}

		public void Dispose()
		{
			ClearParts();
			fParent = null;
		}

		#endregion ObdelixPanePart construction/destruction

		#region ObdelixPanePart properties

		internal Rectangle Bounds
		{
			get { return fBounds; }
			set
			{
				fBounds = value;
				Arrange();
			}
		}

		internal OBDELIXDrawControlState State
		{
			get { return fState; }
			set
			{
				if (fState != value)
				{
					fState = value;
					fOwner.CanvasChanged();
				}
			}
		}

		internal bool EnableDrag
		{
			get
			{
				// Only the header carries a form in the normal state; in the minimized state the
				// gallery items do.
				if (fKind == PartKind.GalleryItem)
					return true;
				return fKind == PartKind.Header && !fOwner.IsMinimizedState();
			}
		}

		internal OBDELIXContainerItem Item
		{
			get
			{
				// Index -1 (or any index without an item) stands for the owner form itself.
				OBDELIXContainerItem result = fOwner.GetPaneItem(fIndex);
				return result != null ? result : fOwner.ThisItem;
			}
		}

		#endregion ObdelixPanePart properties

		#region ObdelixPanePart methods

		internal int IndexOf()
		{
			return fIndex;
		}

		internal virtual void Initialize()
		{
			ClearParts();
		}

		internal ObdelixPanePart AddPart(PartKind kind, int index)
		{
			ObdelixPanePart result = kind == PartKind.GalleryItem ?
				new ObdelixPanePartGalleryItem(fOwner, this, index) : new ObdelixPanePart(fOwner, this, kind, index);
			fParts.Add(result);
			return result;
		}

		internal ObdelixPanePart AddControl(OBDELIXDrawControlType controlType)
		{
			ObdelixPanePart result = AddPart(PartKind.Control, -1);
			result.fControlType = controlType;
			return result;
		}

		protected void ClearParts()
		{
			foreach (ObdelixPanePart part in fParts)
				part.Dispose();
			fParts.Clear();
		}

		/// <summary>
		/// Places the child parts in a strip along the part: icons, gallery items and the button
		/// of a minimized pane from the start, the other buttons from the end, the caption fills
		/// what is left. Parts that do not fit get empty bounds and are neither drawn nor hit.
		/// </summary>
		protected virtual void Arrange()
		{
			bool vertical = fOwner.PaneLayout == ObdelixPaneLayout.plVertical;
			int start = (vertical ? fBounds.Top : fBounds.Left) + PartGap;
			int end = (vertical ? fBounds.Bottom : fBounds.Right) - PartGap;
			int across = vertical ? fBounds.Width : fBounds.Height;
			bool minimized = fOwner.IsMinimizedState();
			ObdelixPanePart text = null;
			for (int i = 0; i < fParts.Count; i++)
			{
				ObdelixPanePart part = fParts[i];
				if (part.fKind == PartKind.Text)
				{
					text = part;
					continue;
				}
				bool leading = part.fKind != PartKind.Control || (minimized && part.fControlType == OBDELIXDrawControlType.Minimize);
				if (!leading) continue;
				// Gallery items before the start index are scrolled out.
				if (part.fKind == PartKind.GalleryItem && part.fIndex < fOwner.StartIndex)
				{
					part.Bounds = Rectangle.Empty;
					continue;
				}
				Size size = part.GetPartSize(across);
				int along = vertical ? size.Height : size.Width;
				part.Bounds = start + along <= end ? PlacePart(start, along, size, vertical) : Rectangle.Empty;
				if (start + along <= end)
					start += along + PartGap;
			}
			for (int i = fParts.Count - 1; i >= 0; i--)
			{
				ObdelixPanePart part = fParts[i];
				if (part.fKind != PartKind.Control || (minimized && part.fControlType == OBDELIXDrawControlType.Minimize))
					continue;
				Size size = part.GetPartSize(across);
				int along = vertical ? size.Height : size.Width;
				part.Bounds = end - along >= start ? PlacePart(end - along, along, size, vertical) : Rectangle.Empty;
				if (end - along >= start)
					end -= along + PartGap;
			}
			if (text != null)
				text.Bounds = end > start ? PlacePart(start, end - start, new Size(end - start, across), vertical) : Rectangle.Empty;
		}

		private Rectangle PlacePart(int start, int along, Size size, bool vertical)
		{
			// The part is centred across the strip.
			if (vertical)
				return new Rectangle(fBounds.Left + (fBounds.Width - size.Width) / 2, start, size.Width, along);
			return new Rectangle(start, fBounds.Top + (fBounds.Height - size.Height) / 2, along, size.Height);
		}

		/// <summary>
		/// Wanted size of the part in a strip that is across pixels thick, as width and height
		/// of a horizontal strip (swapped for a vertical one).
		/// </summary>
		private Size GetPartSize(int across)
		{
			bool vertical = fOwner.PaneLayout == ObdelixPaneLayout.plVertical;
			int width = 0;
			int height = 0;
			switch (fKind)
			{
				case PartKind.Icon:
					width = fOwner.TaskIconWidth;
					height = fOwner.TaskIconHeight;
					break;
				case PartKind.Control:
					width = fOwner.TaskButtonWidth;
					height = fOwner.TaskButtonHeight;
					fOwner.GetButtonSize(fControlType, ref width, ref height);
					break;
				case PartKind.GalleryItem:
					width = fOwner.GetItemTextSize(fIndex).Width + 2 * fOwner.TaskButtonOffset;
					if (fOwner.IsIconPresent(fIndex))
						width += fOwner.TaskIconWidth + PartGap;
					height = across - 2 * PartGap;
					break;
				default:
					height = across;
					break;
			}
			if (vertical)
				return new Size(Math.Min(height, across), width);
			return new Size(width, Math.Min(height, across));
		}

		internal void Paint(Graphics g)
		{
			if (fBounds.Width <= 0 || fBounds.Height <= 0) return;
			int alpha = fOwner.SelectedPart == this ? 1 : 0;
			switch (fKind)
			{
				case PartKind.Main:
					fOwner.OnDraw(new DrawContainerControlArgs(g, fBounds, this, GetPart(PartKind.Area)));
					break;
				case PartKind.Header:
					fOwner.OnDrawHeader(new DrawArgs(g, fBounds, this));
					break;
				case PartKind.Splitter:
					fOwner.OnDrawSplitter(new DrawArgs(g, fBounds, this));
					break;
				case PartKind.Control:
					fOwner.OnDrawControl(new DrawControlArgs(g, fBounds, this, fControlType, State, alpha));
					break;
				case PartKind.GalleryItem:
					fOwner.OnDrawContainerItem(new DrawContainerItemArgs(g, fBounds, this, Item, State, alpha));
					break;
				case PartKind.Icon:
					fOwner.OnDrawIcon(new DrawIconArgs(g, fBounds, this, Item.Icon));
					break;
				case PartKind.Text:
					fOwner.OnDrawText(new DrawTextArgs(g, fBounds, this, GetCaption(), (int)fParent.State, fOwner.Font, fOwner.Painter.WndColor.Text));
					break;
				default:
					// The main area is covered by the form; the main part draws it.
					PaintParts(g);
					break;
			}
		}

		internal void PaintParts(Graphics g)
		{
			foreach (ObdelixPanePart part in fParts)
				part.Paint(g);
		}

		private Rectangle GetPart(PartKind kind)
		{
			foreach (ObdelixPanePart part in fParts)
				if (part.fKind == kind)
					return part.fBounds;
			return Rectangle.Empty;
		}

		private string GetCaption()
		{
			// The header shows the pane caption when one is set; gallery items show their form's.
			if (fParent.fKind == PartKind.Header && !string.IsNullOrEmpty(fOwner.TaskCaption))
				return fOwner.TaskCaption;
			OBDELIXContainerItem item = Item;
			return item.Param.Caption != null ? item.Param.Caption : fOwner.TaskCaption;
		}

		internal void UpdateRegion(Region region, int x, int y)
		{
			// The main area is left out, so painting never covers the form shown there.
			if (fKind == PartKind.Area && !fBounds.IsEmpty)
			{
				Rectangle r = fBounds;
				r.Offset(x, y);
				region.Exclude(r);
			}
			foreach (ObdelixPanePart part in fParts)
				part.UpdateRegion(region, x, y);
		}

		internal void UpdateHitTest(HitTestInfo info, Point pt)
		{
			info.Part = FindPart(pt);
		}

		internal void ResetState(OBDELIXDrawControlState state, ObdelixPanePart except, bool recursive)
		{
			if (this != except)
				fState = state;
			if (recursive)
				foreach (ObdelixPanePart part in fParts)
					part.ResetState(state, except, recursive);
		}

		/// <summary>
		/// The innermost part under the point. Icons and captions belong to the part they sit on.
		/// </summary>
		internal ObdelixPanePart FindPart(Point pt)
		{
			if (!fBounds.Contains(pt)) return null;
			foreach (ObdelixPanePart part in fParts)
			{
				if (part.fKind == PartKind.Icon || part.fKind == PartKind.Text) continue;
				ObdelixPanePart result = part.FindPart(pt);
				if (result != null) return result;
			}
			return this;
		}

		private bool IsSplitterResizable()
		{
			return fKind == PartKind.Splitter && fOwner.IsNormalState() && !fOwner.EnableUserResize();
		}

		internal void DoMouseHover(ObdelixPanePart part, int msg, Point pt)
		{
			if ((fKind == PartKind.Control || fKind == PartKind.GalleryItem) && State != OBDELIXDrawControlState.Down)
				State = OBDELIXDrawControlState.Hot;
			if (IsSplitterResizable())
				fOwner.SetMouseCursor(fBounds.Width < fBounds.Height ? Cursors.VSplit : Cursors.HSplit);
			else
				fOwner.SetMouseCursor(Cursors.Default);
		}

		internal void DoMouseDown(ObdelixPanePart part, int button, Point pt)
		{
			if (fKind == PartKind.Control || fKind == PartKind.GalleryItem)
				State = OBDELIXDrawControlState.Down;
			else if (IsSplitterResizable())
				fOwner.CreateSplitterRuler(fBounds);
		}

		internal void DoMouseUp(ObdelixPanePart part, int button, Point pt)
		{
			// A click is a press and release on the same part. The state is set first, because
			// the click may rebuild the parts.
			if (State != OBDELIXDrawControlState.Down) return;
			State = OBDELIXDrawControlState.Hot;
			if (fKind == PartKind.GalleryItem)
			{
				fOwner.DoShowFloating(fIndex);
				return;
			}
			switch (fControlType)
			{
				case OBDELIXDrawControlType.Minimize:
					fOwner.DoMinimizeButtonClick();
					break;
				case OBDELIXDrawControlType.Close:
					fOwner.DoCloseButtonClick();
					break;
				case OBDELIXDrawControlType.Menu:
					fOwner.DoMenuButtonClick(fBounds);
					break;
				case OBDELIXDrawControlType.Previous:
					fOwner.DoPreviousButtonClick();
					break;
				case OBDELIXDrawControlType.Next:
					fOwner.DoNextButtonClick();
					break;
				case OBDELIXDrawControlType.Split:
					fOwner.DoSplitterButtonClick();
					break;
			}
		}

		internal void DoMouseDblClick(ObdelixPanePart part, int button, Point pt)
		{
			// On buttons and gallery items the second click of a double click is dropped, so it
			// acts once. The header toggles minimized, the splitter toggles hidden.
			if (fKind == PartKind.Control || fKind == PartKind.GalleryItem)
				State = OBDELIXDrawControlState.Up;
			else if (fKind == PartKind.Header && fOwner.IsMinimizeButtonPresent())
				fOwner.DoMinimizeButtonClick();
			else if (fKind == PartKind.Splitter && fOwner.IsSplitButtonPresent())
				fOwner.DoSplitterButtonClick();
		}

		#endregion ObdelixPanePart methods
	}

	/// <summary>
	/// Root part: the whole container split into header, splitter and the main area of the form.
	/// </summary>
	internal class ObdelixPanePartMain : ObdelixPanePart
	{
		internal ObdelixPanePartMain(OBDELIXContainerControl owner, ObdelixPanePart parent, int index)
			: base(owner, parent, PartKind.Main, index)
		{
		}

		internal override void Initialize()
		{
			base.Initialize();
			if (fOwner.Owner == null) return;
			AddPart(PartKind.Area, -1);
			if (!fOwner.IsHiddenState() && fOwner.IsHeaderPresent())
			{
				ObdelixPanePart header = AddPart(PartKind.Header, -1);
				if (fOwner.IsMinimizedState())
				{
					if (fOwner.IsMinimizeButtonPresent())
						header.AddControl(OBDELIXDrawControlType.Minimize);
					// An empty container shows the owner form as its only item.
					int count = Math.Max(1, fOwner.ContainerForm.Count);
					for (int i = 0; i < count; i++)
					{
						int index = fOwner.ContainerForm.Count > 0 ? i : -1;
						ObdelixPanePart item = header.AddPart(PartKind.GalleryItem, index);
						if (fOwner.IsIconPresent(index))
							item.AddPart(PartKind.Icon, index);
						item.AddPart(PartKind.Text, index);
					}
				}
				else
				{
					int index = fOwner.ContainerForm.GetIndex(fOwner.Owner.FormParam);
					if (fOwner.IsIconPresent(index))
						header.AddPart(PartKind.Icon, index);
					header.AddPart(PartKind.Text, index);
					if (fOwner.IsNavigationPresent())
					{
						if (fOwner.IsScrollButtonPresent(false))
							header.AddControl(OBDELIXDrawControlType.Previous);
						if (fOwner.IsScrollButtonPresent(true))
							header.AddControl(OBDELIXDrawControlType.Next);
						header.AddControl(OBDELIXDrawControlType.Menu);
					}
					if (fOwner.IsMinimizeButtonPresent())
						header.AddControl(OBDELIXDrawControlType.Minimize);
					if (fOwner.IsCloseButtonPresent())
						header.AddControl(OBDELIXDrawControlType.Close);
				}
			}
			if (fOwner.IsSplitterPresent())
			{
				ObdelixPanePart splitter = AddPart(PartKind.Splitter, -1);
				if (fOwner.IsSplitButtonPresent() && !fOwner.IsMinimizedState())
					splitter.AddControl(OBDELIXDrawControlType.Split);
			}
		}

		protected override void Arrange()
		{
			Rectangle header, splitter;
			Rectangle area = GetAreaBounds(fBounds, out header, out splitter);
			foreach (ObdelixPanePart part in fParts)
			{
				switch (part.fKind)
				{
					case PartKind.Area:
						part.Bounds = area;
						break;
					case PartKind.Header:
						part.Bounds = header;
						break;
					case PartKind.Splitter:
						part.fBounds = splitter;
						// The split button sits in the middle of the splitter.
						foreach (ObdelixPanePart button in part.fParts)
						{
							bool vertical = splitter.Width < splitter.Height;
							int length = Math.Min(fOwner.GetDPISize(40), vertical ? splitter.Height : splitter.Width);
							button.Bounds = vertical ?
								new Rectangle(splitter.Left, splitter.Top + (splitter.Height - length) / 2, splitter.Width, length) :
								new Rectangle(splitter.Left + (splitter.Width - length) / 2, splitter.Top, length, splitter.Height);
						}
						break;
				}
			}
		}

		/// <summary>
		/// Splits the bounds of the container into header, splitter and main area for the current
		/// layout and state. The splitter lies on the side facing the host's window.
		/// </summary>
		internal Rectangle GetAreaBounds(Rectangle bounds, out Rectangle header, out Rectangle splitter)
		{
			header = Rectangle.Empty;
			splitter = Rectangle.Empty;
			Padding margins = fOwner.Padding;
			Rectangle r = new Rectangle(bounds.Left + margins.Left, bounds.Top + margins.Top,
				bounds.Width - margins.Horizontal, bounds.Height - margins.Vertical);
			if (r.Width <= 0 || r.Height <= 0 || fOwner.Owner == null) return Rectangle.Empty;
			if (fOwner.IsHiddenState())
			{
				if (fOwner.IsSplitterPresent())
					splitter = r;
				return Rectangle.Empty;
			}
			int split = 0;
			if (fOwner.IsSplitterPresent())
				split = fOwner.IsMinimizedState() ? 4 : fOwner.SplitterDepth.Normal;
			switch (fOwner.FormLayout)
			{
				case OBDELIXWindowLayout.Left:
				case OBDELIXWindowLayout.DockLeft:
					splitter = new Rectangle(r.Right - split, r.Top, split, r.Height);
					r.Width -= split;
					break;
				case OBDELIXWindowLayout.Right:
				case OBDELIXWindowLayout.DockRight:
					splitter = new Rectangle(r.Left, r.Top, split, r.Height);
					r.X += split;
					r.Width -= split;
					break;
				case OBDELIXWindowLayout.Top:
				case OBDELIXWindowLayout.DockTop:
				case OBDELIXWindowLayout.Client:
					splitter = new Rectangle(r.Left, r.Bottom - split, r.Width, split);
					r.Height -= split;
					break;
				case OBDELIXWindowLayout.Bottom:
				case OBDELIXWindowLayout.DockBottom:
					splitter = new Rectangle(r.Left, r.Top, r.Width, split);
					r.Y += split;
					r.Height -= split;
					break;
			}
			if (!fOwner.IsHeaderPresent())
				return r;
			// A minimized pane is all header. Otherwise the header takes the top of the rest.
			if (fOwner.IsMinimizedState())
			{
				header = r;
				r = Rectangle.Empty;
			}
			else
			{
				header = new Rectangle(r.Left, r.Top, r.Width, Math.Min(fOwner.HeaderHeight, r.Height));
				r.Y += header.Height;
				r.Height -= header.Height;
			}
			Point offset = fOwner.GetSkinPartOffset(ObdelixSkinPartKind.Header);
			header = new Rectangle(header.Left + offset.X, header.Top + offset.Y,
				header.Width - 2 * offset.X, header.Height - 2 * offset.Y);
			return r;
		}
	}

	/// <summary>
	/// Item of a minimized pane: one per form of the container.
	/// </summary>
	internal class ObdelixPanePartGalleryItem : ObdelixPanePart
	{
		internal ObdelixPanePartGalleryItem(OBDELIXContainerControl owner, ObdelixPanePart parent, int index)
			: base(owner, parent, PartKind.GalleryItem, index)
		{
		}
	}
}
