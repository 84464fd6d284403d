/*
 * Adapts the shared container pane to one host family by overriding its version-dependent
 * behaviour. Nearly every member branches on AppVersion: from v2013 on, the pane uses the new
 * design, a DPI-scaled header, per-side padding, a flat background fill when printed and a
 * one-pixel header skin offset, while older hosts mostly fall back to the base class.
 * CreatePainter picks the skin painter class from the host version number.
 */
namespace ObroVik.Extensions {
  using System;
  using System.Drawing;
  using System.Runtime.InteropServices;
  using System.Windows.Forms;

  [ComVisible(false)]
  public class OBDELIXContainerControlPP : OBDELIXContainerControl {
    #region Constructors 

    protected OBDELIXContainerControlPP() { }

    public OBDELIXContainerControlPP(OBDELIXForm owner) : base(owner) { }
    #endregion

    #region Methods

    /// <summary>
    /// The base setup runs first, then newDesign is turned on for v2013 and later; nothing here
    /// clears it for older hosts.
    /// </summary>
    internal override void Initialize(int ItemType, IntPtr AHostHandle) {
      base.Initialize(ItemType, AHostHandle);
      if (!(this.AppVersion < OBDELIXHostVersion.v2013))
        this.newDesign = true;
    }

    /// <summary>
    /// Every version from v2016 up shares the 2016 painter, only an exact v2013 gets the 2013
    /// painter, and any other value gets the plain one.
    /// </summary>
    internal override SkinPainter CreatePainter(int hostVersion) {
      return (hostVersion >= (int)OBDELIXHostVersion.v2016) ? new SkinPainterPP2016(this) :
        (hostVersion == (int)OBDELIXHostVersion.v2013) ? new SkinPainterPP2013(this) : new SkinPainterPP(this);
    }
    #endregion

    #region Properties
    internal override int HeaderHeight {
      get {
        // From v2013 the height is 23 scaled by DPIratio and rounded: a ratio of 1.25 gives 28.75,
        // so 29. The setter still stores into the base, but the getter ignores that value on these
        // hosts.
        return (this.AppVersion < OBDELIXHostVersion.v2013) ? base.HeaderHeight : (int)Math.Round(23.0 * this.DPIratio);
      }
      set {
        base.HeaderHeight = value;
      }
    }

    internal override void OffsetPanePosition() {
    }

    public override Padding Padding {
      get {
        if (!(this.AppVersion < OBDELIXHostVersion.v2013)) {
          // A hidden pane gets an even 2-pixel border on every side, whatever its layout.
          if (this.IsHiddenState())
            return new Padding(2, 2, 2, 2);
          switch (this.FormLayout) {
            case OBDELIXWindowLayout.Left:
              return new Padding(5, 5, 0, 6);
            case OBDELIXWindowLayout.Right:
              return new Padding(0, 5, 5, 5);
            case OBDELIXWindowLayout.Top:
              return new Padding(5, 5, 5, 0);
            case OBDELIXWindowLayout.Bottom:
              // Unlike the other layouts, the bottom pane keeps no padding on its top edge.
              return new Padding(5, 0, 5, 5);
            default:
              return new Padding(0, 0, 0, 0);
          }
        } else {
          // Hosts older than v2007 get only a 2-pixel top margin unless docked at the bottom;
          // v2007 up to v2013 use the base padding.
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

    // returns whether this type of pane needs the separator draw
    internal override bool EnableSeparator() {
      return true;
    }

    // ensures the pane is shown correctly after resizing
    // or changing it's position within the host application
    internal override void DoResize(bool checkIgnore) {
      // The caller's checkIgnore is dropped and true is always passed on.
      base.DoResize(true);
    }

    internal override bool ObdelixLockWindowUpdate(IntPtr HwndLock) {
      // From v2010 on, no lock is taken and true is returned, so callers see success either way.
      return (this.AppVersion < OBDELIXHostVersion.v2010) ? WindowsAPI.APILockWindowUpdate(HwndLock) : true;
    }

    protected override void OnPrint(PaintEventArgs e) {
      if (!(this.AppVersion < OBDELIXHostVersion.v2013))
        this.Painter.FillColor(e.Graphics, e.ClipRectangle, this.BackColor);
      else
        base.OnPrint(e);
    }

    internal override Point GetSkinPartOffset(ObdelixSkinPartKind kind) {
      if (!(this.AppVersion < OBDELIXHostVersion.v2013)) {
        if (kind == ObdelixSkinPartKind.Header)
          return (this.PaneLayout == ObdelixPaneLayout.plHorizontal) ? new Point(1, 0) : new Point(0, 1);
      }
      return base.GetSkinPartOffset(kind);
    }
    #endregion
  }
}
