/*
 * Adapts the shared container pane to a third host family, following the same v2013 split for
 * design flag, header height, padding, printing and header skin offset. It differs from its
 * siblings in having an internal owner constructor, ignoring HostEnableWindow, and in
 * OffsetPanePosition, which nudges both the pane's and the application window's screen rectangles
 * by single pixels for pre-v2013 hosts. Those nudges depend on the exact host version and dock
 * side, and for most sides they keep one edge of the application window fixed while moving the
 * other.
 */
namespace ObroVik.Extensions {
  using System;
  using System.Drawing;
  using System.Runtime.InteropServices;
  using System.Windows.Forms;

  [ComVisible(false)]
  public class OBDELIXContainerControlXL : OBDELIXContainerControl {
    #region Constructors 

		protected OBDELIXContainerControlXL() { }

    internal OBDELIXContainerControlXL(OBDELIXForm owner) : base(owner) { }
    #endregion

    #region Methods
    internal override void Initialize(int ItemType, IntPtr AHostHandle) {
      base.Initialize(ItemType, AHostHandle);
      // The base setup runs first; newDesign is then set for v2013 and later hosts.
      if (!(this.AppVersion < OBDELIXHostVersion.v2013))
        this.newDesign = true;
    }

    internal override SkinPainter CreatePainter(int hostVersion) {
      // v2016 and above share the 2016 painter; only an exact v2013 gets the 2013 painter, all
      // other values the plain one.
      return (hostVersion >= (int)OBDELIXHostVersion.v2016) ? new SkinPainterXL2016(this) :
        (hostVersion == (int)OBDELIXHostVersion.v2013) ? new SkinPainterXL2013(this) : new SkinPainterXL(this);
    }
    #endregion

    #region Properties


    /// <summary>
    /// Enable or disable requests for the host window are ignored for this pane type.
    /// </summary>
    internal override void HostEnableWindow(bool enabled) {
      // do nothing
    }

    internal override bool EnableSeparator() {
      return true;
    }

    internal override int HeaderHeight {
      get {
        // From v2013 the header is 23 pixels times DPIratio, rounded; a ratio of 1.0 gives exactly
        // 23.
        return (this.AppVersion < OBDELIXHostVersion.v2013) ? base.HeaderHeight : (int)Math.Round(23.0 * this.DPIratio);
      }
      set {
        base.HeaderHeight = value;
      }
    }

    public override Padding Padding {
      get {
        if (!(this.AppVersion < OBDELIXHostVersion.v2013)) {
          if (this.IsHiddenState())
            return new Padding(2, 2, 2, 2);
          switch (this.FormLayout) {
            case OBDELIXWindowLayout.Left:
              // Unlike its siblings, this class leaves 2 pixels on the inner edge facing the
              // document, for example the right edge of a left-docked pane.
              return new Padding(5, 5, 2, 6);
            case OBDELIXWindowLayout.Right:
              return new Padding(2, 5, 5, 6);
            case OBDELIXWindowLayout.Top:
              return new Padding(5, 5, 5, 2);
            case OBDELIXWindowLayout.Bottom:
              return new Padding(5, 2, 5, 6);
            default:
              return new Padding(0, 0, 0, 0);
          }
        } else {
          // Below v2007, any layout except bottom gets just a 2-pixel top margin; the remaining
          // pre-v2013 hosts use the base padding.
          if (this.AppVersion < OBDELIXHostVersion.v2007)
            if (this.FormLayout != OBDELIXWindowLayout.Bottom)
              return new Padding(0, 2, 0, 0);
          return base.Padding;
        }
      }
    }

    internal override IntPtr PositionInZOrder {
      get {
        return (IntPtr)1;
      }
    }

    // Offsets the pane's owner position on screen
    internal override void OffsetPanePosition() {
      // Without an application window there is nothing to offset against, so both rectangles are
      // left unchanged.
      if (this.AppWindow == null)
        return;

      // Hosts from v2013 on use no pixel offsets at all.
      if (!(this.AppVersion < OBDELIXHostVersion.v2013))
        return;

      // All changes are relative to the current values, so each call moves the rectangles again.
      if (this.AppVersion == OBDELIXHostVersion.v2007) {
        switch (this.FormLayout) {
          case OBDELIXWindowLayout.Left:
            this.ScreenPos.x++;
            // Increasing x while decreasing cx moves the application window's left edge right by
            // one and keeps its right edge fixed.
            this.AppWindow.ScreenPos.x++;
            this.AppWindow.ScreenPos.cx--;
            break;
          case OBDELIXWindowLayout.Right:
            // Right and top panes are only adjusted while hidden; bottom panes are never adjusted
            // on v2007.
            if (this.IsHiddenState()) {
              this.ScreenPos.x--;
              this.AppWindow.ScreenPos.cx--;
            }
            break;
          case OBDELIXWindowLayout.Top:
            if (this.IsHiddenState()) {
              this.ScreenPos.y++;
              this.AppWindow.ScreenPos.y++; 
              this.AppWindow.ScreenPos.cy--;
            }
            break;
          case OBDELIXWindowLayout.Bottom:
            break;
        }
      } else if (this.AppVersion == OBDELIXHostVersion.v2010) {
        switch (this.FormLayout) {
          case OBDELIXWindowLayout.Left:
            // Example: a left pane at x=100, y=50, cy=400 becomes x=99, y=49, cy=402, growing one
            // pixel past both top and bottom; the application window's x drops by one and cx grows
            // by one, so its right edge stays put.
            this.ScreenPos.x--;
            this.AppWindow.ScreenPos.x--;
            this.AppWindow.ScreenPos.cx++;
            this.ScreenPos.y--;
            this.ScreenPos.cy += 2;
            break;
          case OBDELIXWindowLayout.Right:
            this.ScreenPos.x++;
            // Only the width grows here, so the application window's right edge moves one pixel
            // right.
            this.AppWindow.ScreenPos.cx++;
            this.ScreenPos.y--;
            this.ScreenPos.cy += 2;
            break;
          case OBDELIXWindowLayout.Top:
            this.ScreenPos.y--;
            // Moving y up by one and adding one to cy keeps the application window's bottom edge
            // where it was.
            this.AppWindow.ScreenPos.y--;
            this.AppWindow.ScreenPos.cy++;
            break;
          case OBDELIXWindowLayout.Bottom:
            this.ScreenPos.y++;
            this.AppWindow.ScreenPos.cy++;
            break;
          default:
            break;
        }
      } else {
        // Reached by pre-v2013 hosts other than v2007 and v2010.
        switch (this.FormLayout) {
          case OBDELIXWindowLayout.Left:
            this.ScreenPos.x++;
            this.ScreenPos.y++;
            this.ScreenPos.cy--;
            break;
          case OBDELIXWindowLayout.Right:
            this.ScreenPos.x--;
            this.AppWindow.ScreenPos.cx--;
            this.ScreenPos.y++;
            this.ScreenPos.cy--;
            break;
          case OBDELIXWindowLayout.Top:
            // For top and bottom panes the left edge moves one pixel right and the width shrinks
            // by one, keeping the right edge fixed.
            this.ScreenPos.x++; this.ScreenPos.cx--;
            this.ScreenPos.y++;
            break;
          case OBDELIXWindowLayout.Bottom:
            this.ScreenPos.x++; this.ScreenPos.cx--;
            break;
          default:
            break;
        }
      }
    }

    internal override bool ObdelixLockWindowUpdate(IntPtr HwndLock) {
      // Hosts from v2010 on skip the window lock and simply report success.
      return (this.AppVersion < OBDELIXHostVersion.v2010) ? WindowsAPI.APILockWindowUpdate(HwndLock) : true;
    }

    internal override Point GetSkinPartOffset(ObdelixSkinPartKind kind) {
      if (!(this.AppVersion < OBDELIXHostVersion.v2013)) {
        // On v2013 and later the header skin part shifts one pixel, along x for horizontal panes
        // and along y for vertical ones.
        if (kind == ObdelixSkinPartKind.Header)
          return (this.PaneLayout == ObdelixPaneLayout.plHorizontal) ? new Point(1, 0) : new Point(0, 1);
      }
      return base.GetSkinPartOffset(kind);
    }

    protected override void OnPrint(PaintEventArgs e) {
      // From v2013 printing only fills the clip rectangle with BackColor through the painter;
      // older hosts print as the base does.
      if (!(this.AppVersion < OBDELIXHostVersion.v2013))
        this.Painter.FillColor(e.Graphics, e.ClipRectangle, this.BackColor);
      else
        base.OnPrint(e);
    }
    #endregion
  }
}
