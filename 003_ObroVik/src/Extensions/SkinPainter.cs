/*
 * Holds one colour set per container and paints the container's parts with it. Each painter owns
 * one ObdelixWndColors instance: InitThemeColor fills it through SetColors, and every drawing
 * method reads it together with Flat. The constructor loads the Classic colours, Initialize later
 * sets the line width and the container's theme, and ResetSkin reloads only the colours. Derived
 * painters change only the host colour, Flat and the theme mapping; the drawing code is shared.
 * The glyph pen is created when first needed and discarded whenever the colours or the line width
 * change, so it always matches them.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace ObroVik.Extensions
{
	/// <summary>
	/// Colours of a container for the current host version and theme.
	/// </summary>
	internal class ObdelixWndColors
	{
		/// <summary>
		/// Fills the main area and unhighlighted parts, and is what the header falls back to when
		/// alpha is zero or less.
		/// </summary>
		internal Color Background;
		internal Color Header;
		internal Color HeaderEnd;
		internal Color Text;
		internal Color Border;
		internal Color Splitter;
		internal Color ButtonHot;
		/// <summary>
		/// Pressed buttons, and in classic painters the active gallery item as well.
		/// </summary>
		internal Color ButtonDown;
		/// <summary>
		/// Set by SetColors to the same fixed value in every theme and every painter.
		/// </summary>
		internal Color Highlight;
		/// <summary>
		/// Copied from HostColor in SetColors rather than read at draw time; a flat painter uses it
		/// for the bar under the active gallery item.
		/// </summary>
		internal Color Accent;
	}

	/// <summary>
	/// Paints the parts of a container. The base painter draws the classic look (gradients and
	/// framed buttons) in the Windows or office 2007/2010 theme colours; the 2013 and 2016 host
	/// painters draw flat in their office theme colours and the host's accent colour.
	/// </summary>
	internal class SkinPainter
	{
		#region SkinPainter members

		protected OBDELIXContainerControl fOwner = null;
		/// <summary>
		/// Created once and changed in place, so a reference obtained from WndColor sees later
		/// theme changes.
		/// </summary>
		private ObdelixWndColors fWndColor = new ObdelixWndColors();
		/// <summary>
		/// Stays null until GlyphPen first needs it; DropPen discards it so the next use picks up
		/// the current colour and width.
		/// </summary>
		private Pen fGlyphPen = null;
		/// <summary>
		/// Stays 1 until Initialize scales it by the DPI ratio.
		/// </summary>
		private float fLineWidth = 1;

		#endregion SkinPainter members

		#region SkinPainter construction/destruction

		internal SkinPainter(OBDELIXContainerControl owner)
		{
			fOwner = owner;
			// InitThemeColor is virtual, so a derived painter's override already runs here and a
			// flat painter starts with flat colours.
			InitThemeColor(ThemeColorIndex.Classic);
		}

		public void Dispose()
		{
			// Only the cached pen lives across calls; brushes and other pens are disposed where
			// they are made.
			DropPen();
		}

		#endregion SkinPainter construction/destruction

		#region SkinPainter properties

		internal ObdelixWndColors WndColor
		{
			get { return fWndColor; }
		}

		/// <summary>
		/// SetColors copies this into Accent, so a changed value only takes effect after the
		/// colours are loaded again.
		/// </summary>
		protected virtual Color HostColor
		{
			get { return SystemColors.Highlight; }
		}

		/// <summary>
		/// When true, gradients, button frames, the splitter grip and the classic active-item fill
		/// are skipped.
		/// </summary>
		protected virtual bool Flat
		{
			get { return false; }
		}

		private Pen GlyphPen
		{
			get
			{
				if (fGlyphPen == null)
					fGlyphPen = new Pen(fWndColor.Text, fLineWidth);
				return fGlyphPen;
			}
		}

		#endregion SkinPainter properties

		#region SkinPainter colours

		/// <summary>
		/// Line width follows the DPI ratio; the colours follow the container's theme.
		/// </summary>
		internal void Initialize()
		{
			// Example: a ratio of 1.25 rounds to 1, 1.75 rounds to 2, and anything that rounds to
			// 0 is raised to the minimum of 1.
			fLineWidth = (float)Math.Max(1, Math.Round(fOwner.DPIratio));
			// The cached pen still has the old width, so it must be discarded even when the theme
			// stays the same.
			DropPen();
			InitThemeColor(fOwner.ThemeIndex);
		}

		internal virtual void InitThemeColor(ThemeColorIndex index)
		{
			// Hot and pressed colours shared by every case except Aero and the default, which
			// bring their own.
			Color hot = Color.FromArgb(0xFF, 0xEE, 0xC2);
			Color down = Color.FromArgb(0xFE, 0x8E, 0x4B);
			switch (index)
			{
				case ThemeColorIndex.Luna_Blue:
					SetColors(Rgb(0xD6DFF7), Rgb(0xC4DAFA), Rgb(0x7BA2E7), Color.Black, Rgb(0x6375D6), Rgb(0xA5BFE7), hot, down);
					break;
				case ThemeColorIndex.Luna_Olive:
					SetColors(Rgb(0xF4F7DE), Rgb(0xF1F3DE), Rgb(0xB5C48F), Color.Black, Rgb(0x758D5E), Rgb(0xCCD9AD), hot, down);
					break;
				case ThemeColorIndex.Luna_Silver:
					SetColors(Rgb(0xEEEEF4), Rgb(0xF3F3F7), Rgb(0xC0C0D3), Color.Black, Rgb(0x7C7C94), Rgb(0xD7D7E5), hot, down);
					break;
				case ThemeColorIndex.Aero:
					SetColors(Rgb(0xF0F0F0), Rgb(0xFAFAFA), Rgb(0xDCE6F4), Color.Black, Rgb(0x8E8F8F), Rgb(0xE3E3E3), Rgb(0xE5F3FB), Rgb(0xCCE8FF));
					break;
				case ThemeColorIndex.Black:
					SetColors(Rgb(0x535353), Rgb(0x595959), Rgb(0x3B3B3B), Color.White, Rgb(0x2E2E2E), Rgb(0x454545), hot, down);
					break;
				default:
					// Unlisted indexes take the system colours, so the look follows the Windows
					// colour scheme.
					SetColors(SystemColors.Control, SystemColors.ControlLightLight, SystemColors.Control, SystemColors.ControlText,
						SystemColors.ControlDark, SystemColors.Control, SystemColors.ControlLight, SystemColors.ControlDark);
					break;
			}
		}

		/// <summary>
		/// Flat colours of the office 2013 and 2016 themes.
		/// </summary>
		protected void SetFlatColors(ThemeColorIndex index)
		{
			// In every case here, header, header end and background are one colour, so FillPart
			// fills headers solid even without the Flat check.
			switch (index)
			{
				case ThemeColorIndex.LightGray:
					SetColors(Rgb(0xF3F3F3), Rgb(0xF3F3F3), Rgb(0xF3F3F3), Rgb(0x444444), Rgb(0xC6C6C6), Rgb(0xE1E1E1), Rgb(0xDADADA), Rgb(0xC6C6C6));
					break;
				case ThemeColorIndex.DarkGray:
					SetColors(Rgb(0xDEDEDE), Rgb(0xDEDEDE), Rgb(0xDEDEDE), Rgb(0x262626), Rgb(0xABABAB), Rgb(0xD4D4D4), Rgb(0xC6C6C6), Rgb(0xABABAB));
					break;
				case ThemeColorIndex.Black:
					SetColors(Rgb(0x262626), Rgb(0x262626), Rgb(0x262626), Rgb(0xF0F0F0), Rgb(0x444444), Rgb(0x363636), Rgb(0x505050), Rgb(0x6A6A6A));
					break;
				case ThemeColorIndex.Colorful:
					SetColors(Rgb(0xE6E6E6), Rgb(0xE6E6E6), Rgb(0xE6E6E6), Rgb(0x262626), Rgb(0xC6C6C6), Rgb(0xD4D4D4), Rgb(0xC5C5C5), Rgb(0xB1B1B1));
					break;
				default:
					SetColors(Color.White, Color.White, Color.White, Rgb(0x444444), Rgb(0xD4D4D4), Rgb(0xF0F0F0), Rgb(0xE5E5E5), Rgb(0xCACACA));
					break;
			}
		}

		// Office 2013 knows White, Light Gray and Dark Gray; 2016 Colorful, White, Dark Gray and Black.
		protected static ThemeColorIndex Theme2013(ThemeColorIndex index)
		{
			// Example: Black or Colorful maps to White, while LightGray stays LightGray.
			return (index == ThemeColorIndex.LightGray || index == ThemeColorIndex.DarkGray) ? index : ThemeColorIndex.White;
		}

		protected static ThemeColorIndex Theme2016(ThemeColorIndex index)
		{
			// Example: LightGray maps to Colorful, while Black stays Black.
			return (index == ThemeColorIndex.White || index == ThemeColorIndex.DarkGray || index == ThemeColorIndex.Black) ? index : ThemeColorIndex.Colorful;
		}

		private static Color Rgb(int rgb)
		{
			// Splits a 0xRRGGBB integer into its bytes with full alpha; for example, 0x123456
			// gives red 0x12, green 0x34 and blue 0x56.
			return Color.FromArgb((rgb >> 16) & 0xFF, (rgb >> 8) & 0xFF, rgb & 0xFF);
		}

		private void SetColors(Color background, Color header, Color headerEnd, Color text, Color border, Color splitter, Color hot, Color down)
		{
			fWndColor.Background = background;
			fWndColor.Header = header;
			fWndColor.HeaderEnd = headerEnd;
			fWndColor.Text = text;
			fWndColor.Border = border;
			fWndColor.Splitter = splitter;
			fWndColor.ButtonHot = hot;
			fWndColor.ButtonDown = down;
			fWndColor.Highlight = Rgb(0xFFD58C);
			fWndColor.Accent = HostColor;
			// Text may have changed, and the pen keeps the colour it was made with.
			DropPen();
		}

		/// <summary>
		/// After a theme change the colours are read again for the container's theme.
		/// </summary>
		internal void ResetSkin()
		{
			// Unlike Initialize, this leaves the line width and the cached pen's width as they
			// are.
			InitThemeColor(fOwner.ThemeIndex);
		}

		private void DropPen()
		{
			if (fGlyphPen != null)
			{
				fGlyphPen.Dispose();
				fGlyphPen = null;
			}
		}

		#endregion SkinPainter colours

		#region SkinPainter drawing

		internal void FillColor(Graphics g, Rectangle r, Color c)
		{
			using (SolidBrush brush = new SolidBrush(c))
				g.FillRectangle(brush, r);
		}

		private void FillPart(Graphics g, Rectangle r, Color from, Color to, bool vertical)
		{
			// LinearGradientBrush throws for a rectangle of zero width or height, so empty parts
			// are skipped before it is built.
			if (r.Width <= 0 || r.Height <= 0) return;
			// A gradient between two equal colours would look the same, so a solid fill is used
			// instead.
			if (Flat || from == to)
			{
				FillColor(g, r, from);
				return;
			}
			// A vertical pane shades from left to right and a horizontal pane from top to bottom.
			using (LinearGradientBrush brush = new LinearGradientBrush(r, from, to, vertical ? LinearGradientMode.Horizontal : LinearGradientMode.Vertical))
				g.FillRectangle(brush, r);
		}

		private void DrawFrame(Graphics g, Rectangle r, Color c)
		{
			using (Pen pen = new Pen(c))
				g.DrawRectangle(pen, r.Left, r.Top, r.Width - 1, r.Height - 1);
		}

		internal void DrawBackGround(Graphics g, Rectangle r)
		{
			FillColor(g, r, fWndColor.Background);
		}

		internal void DrawMainArea(Graphics g, Rectangle r)
		{
			if (r.Width <= 0 || r.Height <= 0) return;
			FillColor(g, r, fWndColor.Background);
			// A FixedSingle region gets a frame just outside the form.
			int border = fOwner.RegionBorderSize;
			if (border > 0)
				DrawFrame(g, Rectangle.Inflate(r, border, border), fWndColor.Border);
		}

		internal void DrawHeader(Graphics g, Rectangle r, int alpha)
		{
			bool vertical = fOwner.PaneLayout == ObdelixPaneLayout.plVertical;
			bool highlight = fOwner.IsHeaderHighlight();
			Color from = highlight ? fWndColor.Highlight : fWndColor.Header;
			Color to = highlight ? fWndColor.Highlight : fWndColor.HeaderEnd;
			// Without alpha the header keeps the background colour.
			if (alpha <= 0)
				from = to = fWndColor.Background;
			FillPart(g, r, from, to, vertical);
			// Classic painters always draw the separator; flat painters draw it only when the
			// owner enables it.
			if (!Flat || fOwner.EnableSeparator())
			{
				using (Pen pen = new Pen(fWndColor.Border))
				{
					// The line sits on the header's inner edge: the right column of a vertical
					// pane or the bottom row of a horizontal one.
					if (vertical)
						g.DrawLine(pen, r.Right - 1, r.Top, r.Right - 1, r.Bottom - 1);
					else
						g.DrawLine(pen, r.Left, r.Bottom - 1, r.Right - 1, r.Bottom - 1);
				}
			}
		}

		internal void DrawHeaderMinimize(Graphics g, Rectangle r, int alpha)
		{
			bool vertical = fOwner.PaneLayout == ObdelixPaneLayout.plVertical;
			// Unlike DrawHeader, the minimized header ignores highlighting.
			Color from = alpha > 0 ? fWndColor.Header : fWndColor.Background;
			Color to = alpha > 0 ? fWndColor.HeaderEnd : fWndColor.Background;
			FillPart(g, r, from, to, vertical);
			if (!Flat)
				DrawFrame(g, r, fWndColor.Border);
		}

		internal void DrawSplitter(Graphics g, Rectangle r)
		{
			if (r.Width <= 0 || r.Height <= 0) return;
			FillColor(g, r, fOwner.IsSplitterHighlight() ? fWndColor.Highlight : fWndColor.Splitter);
			if (Flat) return;
			// The classic splitter has a grip of three dots in its middle.
			bool vertical = r.Width < r.Height;
			using (SolidBrush brush = new SolidBrush(fWndColor.Border))
			{
				for (int i = -1; i <= 1; i++)
				{
					int x = r.Left + r.Width / 2 - 1 + (vertical ? 0 : i * 4);
					int y = r.Top + r.Height / 2 - 1 + (vertical ? i * 4 : 0);
					g.FillRectangle(brush, x, y, 2, 2);
				}
			}
		}

		internal void DrawPaneButton(Graphics g, Rectangle r, OBDELIXDrawControlType type, OBDELIXDrawControlState state, int alpha)
		{
			if (r.Width <= 0 || r.Height <= 0) return;
			// With no state and zero alpha nothing is filled, so the header colour shows behind
			// the glyph.
			if (state == OBDELIXDrawControlState.Down || state == OBDELIXDrawControlState.Hot || alpha > 0)
			{
				FillColor(g, r, state == OBDELIXDrawControlState.Down ? fWndColor.ButtonDown : fWndColor.ButtonHot);
				if (!Flat)
					DrawFrame(g, r, fWndColor.Border);
			}
			bool vertical = fOwner.PaneLayout == ObdelixPaneLayout.plVertical;
			// Trims a quarter from each side, leaving the middle half; for example, a 16x16 button
			// at (0, 0) gets the glyph area (4, 4, 8, 8).
			Rectangle glyph = Rectangle.Inflate(r, -r.Width / 4, -r.Height / 4);
			switch (type)
			{
				case OBDELIXDrawControlType.Close:
					// The close cross is stroked with the cached pen, whose width follows the DPI
					// ratio; arrows are filled polygons instead.
					g.DrawLine(GlyphPen, glyph.Left, glyph.Top, glyph.Right, glyph.Bottom);
					g.DrawLine(GlyphPen, glyph.Left, glyph.Bottom, glyph.Right, glyph.Top);
					break;
				case OBDELIXDrawControlType.Menu:
					DrawArrow(g, glyph, ArrowDirection.Down);
					break;
				case OBDELIXDrawControlType.Previous:
					DrawArrow(g, glyph, vertical ? ArrowDirection.Up : ArrowDirection.Left);
					break;
				case OBDELIXDrawControlType.Next:
					DrawArrow(g, glyph, vertical ? ArrowDirection.Down : ArrowDirection.Right);
					break;
				case OBDELIXDrawControlType.Minimize:
					// Points to the pane's side to minimize, away from it to restore.
					DrawArrow(g, glyph, GetSideDirection(fOwner.IsMinimizedState()));
					break;
				case OBDELIXDrawControlType.Split:
					// Uses the same rule as Minimize, turned around by the hidden state rather
					// than the minimized state.
					DrawArrow(g, glyph, GetSideDirection(fOwner.IsHiddenState()));
					break;
			}
		}

		private ArrowDirection GetSideDirection(bool reverse)
		{
			switch (fOwner.FormLayout)
			{
				case OBDELIXWindowLayout.Left:
				case OBDELIXWindowLayout.DockLeft:
					return reverse ? ArrowDirection.Right : ArrowDirection.Left;
				case OBDELIXWindowLayout.Right:
				case OBDELIXWindowLayout.DockRight:
					return reverse ? ArrowDirection.Left : ArrowDirection.Right;
				case OBDELIXWindowLayout.Bottom:
				case OBDELIXWindowLayout.DockBottom:
					return reverse ? ArrowDirection.Up : ArrowDirection.Down;
				default:
					// Top and every layout not listed above point up by default, and down when
					// reversed.
					return reverse ? ArrowDirection.Down : ArrowDirection.Up;
			}
		}

		private void DrawArrow(Graphics g, Rectangle r, ArrowDirection direction)
		{
			// Example: the glyph (4, 4, 8, 8) gives size 4 and centre (8, 8), so a left arrow has
			// the corners (6, 8), (10, 4) and (10, 12).
			int size = Math.Max(2, Math.Min(r.Width, r.Height) / 2);
			int x = r.Left + r.Width / 2;
			int y = r.Top + r.Height / 2;
			Point[] points;
			switch (direction)
			{
				case ArrowDirection.Left:
					points = new Point[] { new Point(x - size / 2, y), new Point(x + size / 2, y - size), new Point(x + size / 2, y + size) };
					break;
				case ArrowDirection.Right:
					points = new Point[] { new Point(x + size / 2, y), new Point(x - size / 2, y - size), new Point(x - size / 2, y + size) };
					break;
				case ArrowDirection.Up:
					points = new Point[] { new Point(x, y - size / 2), new Point(x - size, y + size / 2), new Point(x + size, y + size / 2) };
					break;
				default:
					points = new Point[] { new Point(x, y + size / 2), new Point(x - size, y - size / 2), new Point(x + size, y - size / 2) };
					break;
			}
			using (SolidBrush brush = new SolidBrush(fWndColor.Text))
				g.FillPolygon(brush, points);
		}

		internal void DrawPaneText(Graphics g, Rectangle r, string text, OBDELIXDrawControlState state, Font font, Color fore, Color back)
		{
			if (string.IsNullOrEmpty(text) || r.Width <= 0 || r.Height <= 0) return;
			// Pressed text moves by a pixel.
			if (state == OBDELIXDrawControlState.Down)
				r.Offset(1, 1);
			// Text in a tall rectangle goes through GDI+ with a vertical string format, because
			// the TextRenderer flags have no vertical direction.
			if (r.Height > r.Width)
			{
				using (StringFormat format = new StringFormat(StringFormatFlags.DirectionVertical | StringFormatFlags.NoWrap))
				using (SolidBrush brush = new SolidBrush(fore))
				{
					format.Trimming = StringTrimming.EllipsisCharacter;
					format.LineAlignment = StringAlignment.Center;
					g.DrawString(text, font, brush, r, format);
				}
			}
			else
				TextRenderer.DrawText(g, text, font, r, fore, back, TextFormatFlags.Left | TextFormatFlags.VerticalCenter |
					TextFormatFlags.EndEllipsis | TextFormatFlags.SingleLine | TextFormatFlags.NoPrefix);
		}

		internal void DrawGalleryItem(Graphics g, Rectangle r, OBDELIXContainerItem item, OBDELIXDrawControlState state, int alpha)
		{
			if (r.Width <= 0 || r.Height <= 0) return;
			bool active = fOwner.IsActiveItem(item);
			// Order of precedence: highlight, then pressed (or active in a classic painter), then
			// hot or nonzero alpha; with none of these the item is not filled.
			if (fOwner.IsItemHighlight(item))
				FillColor(g, r, fWndColor.Highlight);
			else if (state == OBDELIXDrawControlState.Down || (active && !Flat))
				FillColor(g, r, fWndColor.ButtonDown);
			else if (state == OBDELIXDrawControlState.Hot || alpha > 0)
				FillColor(g, r, fWndColor.ButtonHot);
			if (!Flat)
				DrawFrame(g, r, fWndColor.Border);
			else if (active)
			{
				// The floating item of a flat pane is marked by a bar in the host's colour.
				Rectangle bar = r.Height > r.Width ? new Rectangle(r.Left, r.Top, 2, r.Height) : new Rectangle(r.Left, r.Bottom - 2, r.Width, 2);
				FillColor(g, bar, fWndColor.Accent);
			}
		}

		#endregion SkinPainter drawing
	}

	#region Host painters

	/// <summary>
	/// The host painters change only HostColor, Flat and the theme mapping; all drawing stays in
	/// SkinPainter.
	/// </summary>
	internal class SkinPainterOL : SkinPainter
	{
		internal SkinPainterOL(OBDELIXContainerControl o) : base(o) { }

		protected override Color HostColor
		{
			get { return Color.FromArgb(0x00, 0x72, 0xC6); }
		}
	}

	/// <summary>
	/// The 2013 painters turn flat drawing on and reduce any theme index to one their mapping knows
	/// before the flat colours are set.
	/// </summary>
	internal class SkinPainterOL2013 : SkinPainterOL
	{
		internal SkinPainterOL2013(OBDELIXContainerControl o) : base(o) { }

		protected override bool Flat
		{
			get { return true; }
		}

		internal override void InitThemeColor(ThemeColorIndex index)
		{
			SetFlatColors(Theme2013(index));
		}
	}

	/// <summary>
	/// Inherits Flat and the host colour from the 2013 painter and changes only the theme mapping.
	/// </summary>
	internal class SkinPainterOL2016 : SkinPainterOL2013
	{
		internal SkinPainterOL2016(OBDELIXContainerControl o) : base(o) { }

		internal override void InitThemeColor(ThemeColorIndex index)
		{
			SetFlatColors(Theme2016(index));
		}
	}

	internal class SkinPainterPP : SkinPainter
	{
		internal SkinPainterPP(OBDELIXContainerControl o) : base(o) { }

		protected override Color HostColor
		{
			get { return Color.FromArgb(0xB7, 0x47, 0x2A); }
		}
	}

	internal class SkinPainterPP2013 : SkinPainterPP
	{
		internal SkinPainterPP2013(OBDELIXContainerControl o) : base(o) { }

		protected override bool Flat
		{
			get { return true; }
		}

		internal override void InitThemeColor(ThemeColorIndex index)
		{
			SetFlatColors(Theme2013(index));
		}
	}

	internal class SkinPainterPP2016 : SkinPainterPP2013
	{
		internal SkinPainterPP2016(OBDELIXContainerControl o) : base(o) { }

		internal override void InitThemeColor(ThemeColorIndex index)
		{
			SetFlatColors(Theme2016(index));
		}
	}

	internal class SkinPainterWD : SkinPainter
	{
		internal SkinPainterWD(OBDELIXContainerControl o) : base(o) { }

		protected override Color HostColor
		{
			get { return Color.FromArgb(0x2B, 0x57, 0x9A); }
		}
	}

	internal class SkinPainterWD2013 : SkinPainterWD
	{
		internal SkinPainterWD2013(OBDELIXContainerControl o) : base(o) { }

		protected override bool Flat
		{
			get { return true; }
		}

		internal override void InitThemeColor(ThemeColorIndex index)
		{
			SetFlatColors(Theme2013(index));
		}
	}

	/// <summary>
	/// Each host has the same three steps: a classic painter with its own host colour, a flat 2013
	/// painter and a 2016 painter derived from it.
	/// </summary>
	internal class SkinPainterWD2016 : SkinPainterWD2013
	{
		internal SkinPainterWD2016(OBDELIXContainerControl o) : base(o) { }

		internal override void InitThemeColor(ThemeColorIndex index)
		{
			SetFlatColors(Theme2016(index));
		}
	}

	internal class SkinPainterXL : SkinPainter
	{
		internal SkinPainterXL(OBDELIXContainerControl o) : base(o) { }

		protected override Color HostColor
		{
			get { return Color.FromArgb(0x21, 0x73, 0x46); }
		}
	}

	internal class SkinPainterXL2013 : SkinPainterXL
	{
		internal SkinPainterXL2013(OBDELIXContainerControl o) : base(o) { }

		protected override bool Flat
		{
			get { return true; }
		}

		internal override void InitThemeColor(ThemeColorIndex index)
		{
			SetFlatColors(Theme2013(index));
		}
	}

	internal class SkinPainterXL2016 : SkinPainterXL2013
	{
		internal SkinPainterXL2016(OBDELIXContainerControl o) : base(o) { }

		/// <summary>
		/// Like the other 2016 painters, this one keeps Flat from its parent and maps the index
		/// with Theme2016 before setting the flat colours.
		/// </summary>
		internal override void InitThemeColor(ThemeColorIndex index)
		{
			SetFlatColors(Theme2016(index));
		}
	}

	#endregion Host painters
}
