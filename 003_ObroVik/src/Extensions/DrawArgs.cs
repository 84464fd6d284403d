/*
 * Carries what a container draw handler needs: the Graphics, the bounds of the drawn part, and the
 * part itself, so the handler can call DrawControls to paint the parts placed on it. The base
 * class keeps these three values, and each subclass adds read-only data for one kind of drawing: a
 * clip area, a control type with state and alpha, an icon image, text with font and color, or a
 * container item. Every value is fixed by an internal constructor, so only code in this assembly
 * builds these arguments.
 */
using System;
using System.Drawing;

namespace ObroVik.Extensions
{
	/// <summary>
	/// Arguments of the container's draw events. DrawControls paints the parts inside the drawn part.
	/// </summary>
	public class DrawArgs : EventArgs
	{
		private Graphics fGraphics;
		private Rectangle fBounds;
		private ObdelixPanePart fPart;

		internal DrawArgs(Graphics g, Rectangle bounds, ObdelixPanePart part)
		{
			fGraphics = g;
			fBounds = bounds;
			fPart = part;
		}

		/// <summary>
		/// Graphics to draw on
		/// </summary>
		public Graphics Graphics
		{
			get { return fGraphics; }
		}

		/// <summary>
		/// Bounds of the drawn part
		/// </summary>
		public Rectangle Bounds
		{
			get { return fBounds; }
		}

		/// <summary>
		/// Draws the controls placed on the part
		/// </summary>
		public void DrawControls()
		{
			// With no part, DrawControls paints nothing and the handler's own drawing is
			// unaffected.
			if (fPart != null)
				fPart.PaintParts(fGraphics);
		}
	}

	public class DrawContainerControlArgs : DrawArgs
	{
		/// <summary>
		/// Set once by the constructor, apart from the bounds of the drawn part that the base class
		/// keeps.
		/// </summary>
		private Rectangle fClipBounds;

		internal DrawContainerControlArgs(Graphics g, Rectangle bounds, ObdelixPanePart part, Rectangle clipBounds)
			: base(g, bounds, part)
		{
			fClipBounds = clipBounds;
		}

		/// <summary>
		/// Main area of the container, where the form is shown
		/// </summary>
		public Rectangle ClipBounds
		{
			get { return fClipBounds; }
		}
	}

	public class DrawControlArgs : DrawArgs
	{
		private OBDELIXDrawControlType fControlType;
		private OBDELIXDrawControlState fState;
		/// <summary>
		/// Stored as given; no range is checked here, so the handler sees the caller's value
		/// unchanged.
		/// </summary>
		private int fAlpha;

		internal DrawControlArgs(Graphics g, Rectangle bounds, ObdelixPanePart part, OBDELIXDrawControlType controlType, OBDELIXDrawControlState state, int alpha)
			: base(g, bounds, part)
		{
			fControlType = controlType;
			fState = state;
			fAlpha = alpha;
		}

		public OBDELIXDrawControlType ControlType
		{
			get { return fControlType; }
		}

		public OBDELIXDrawControlState State
		{
			get { return fState; }
		}

		public int Alpha
		{
			get { return fAlpha; }
		}
	}

	public class DrawIconArgs : DrawArgs
	{
		private Image fImage;

		internal DrawIconArgs(Graphics g, Rectangle bounds, ObdelixPanePart part, Image image)
			: base(g, bounds, part)
		{
			fImage = image;
		}

		public Image Image
		{
			get { return fImage; }
		}
	}

	public class DrawTextArgs : DrawArgs
	{
		private string fText;
		/// <summary>
		/// Unlike the enum states of the control and item arguments, the text state is a plain int
		/// passed through untouched.
		/// </summary>
		private int fState;
		private Font fFont;
		private Color fForeColor;

		internal DrawTextArgs(Graphics g, Rectangle bounds, ObdelixPanePart part, string text, int state, Font font, Color foreColor)
			: base(g, bounds, part)
		{
			fText = text;
			fState = state;
			fFont = font;
			fForeColor = foreColor;
		}

		public string Text
		{
			get { return fText; }
		}

		public int State
		{
			get { return fState; }
		}

		public Font Font
		{
			get { return fFont; }
		}

		public Color ForeColor
		{
			get { return fForeColor; }
		}
	}

	public class DrawContainerItemArgs : DrawArgs
	{
		/// <summary>
		/// The item being drawn, passed together with its own state and alpha.
		/// </summary>
		private OBDELIXContainerItem fItem;
		private OBDELIXDrawControlState fState;
		private int fAlpha;

		internal DrawContainerItemArgs(Graphics g, Rectangle bounds, ObdelixPanePart part, OBDELIXContainerItem item, OBDELIXDrawControlState state, int alpha)
			: base(g, bounds, part)
		{
			fItem = item;
			fState = state;
			fAlpha = alpha;
		}

		public OBDELIXContainerItem Item
		{
			get { return fItem; }
		}

		public OBDELIXDrawControlState State
		{
			get { return fState; }
		}

		public int Alpha
		{
			get { return fAlpha; }
		}
	}
}
