/*
 * Adapts the shared container pane to another host family, with the same version split as its
 * siblings: v2013 and later hosts get the new design, DPI-scaled header, per-side padding, flat
 * printed background and header skin offset, while older hosts use the base behaviour. It also
 * filters window messages: when a v2010 host tries to show the pane while its owner form is
 * hidden, the show request is stripped before the base handler sees it. Errors in message handling
 * are logged and handed to the exception manager instead of escaping the window procedure.
 */
namespace ObroVik.Extensions {
  using System;
  using System.Drawing;
  using System.Runtime.InteropServices;
  using System.Windows.Forms;

  [ComVisible(false)]
  public class OBDELIXContainerControlWD : OBDELIXContainerControl {
    #region Constructors 

    protected OBDELIXContainerControlWD() { }

    public OBDELIXContainerControlWD(OBDELIXForm owner) : base(owner) { }
    #endregion

    #region Methods

    internal override void Initialize(int ItemType, IntPtr AHostHandle) {
      base.Initialize(ItemType, AHostHandle);
      // Runs after the base setup and only ever sets newDesign, for v2013 and later hosts.
      if (!(this.AppVersion < OBDELIXHostVersion.v2013))
        this.newDesign = true;
    }

    internal override void OffsetPanePosition() {
    }

    internal override SkinPainter CreatePainter(int hostVersion) {
      // A host of v2016 or above gets the 2016 painter, exactly v2013 the 2013 painter, and
      // anything else the plain painter.
      return (hostVersion >= (int)OBDELIXHostVersion.v2016) ? new SkinPainterWD2016(this) :
        (hostVersion == (int)OBDELIXHostVersion.v2013) ? new SkinPainterWD2013(this) : new SkinPainterWD(this);
    }
    #endregion

    #region Properties

    internal override int HeaderHeight {
      get {
        // For v2013 and later, 23 times DPIratio, rounded: a ratio of 1.5 gives 34.5, which
        // Math.Round takes to 34.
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
              return new Padding(5, 5, 0, 6);
            case OBDELIXWindowLayout.Right:
              return new Padding(0, 5, 5, 5);
            case OBDELIXWindowLayout.Top:
              return new Padding(5, 5, 5, 0);
            case OBDELIXWindowLayout.Bottom:
              // The bottom layout keeps a 2-pixel top margin here, where the other container
              // classes differ.
              return new Padding(5, 2, 5, 5);
            default:
              return new Padding(0, 0, 0, 0);
          }
        } else {
          // Below v2007, non-bottom layouts get only a 2-pixel top margin; other older hosts use
          // the base padding.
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

    internal override bool ObdelixLockWindowUpdate(IntPtr HwndLock) {
      // Hosts from v2010 skip the lock entirely and report success.
      return (this.AppVersion < OBDELIXHostVersion.v2010) ? WindowsAPI.APILockWindowUpdate(HwndLock) : true;
    }

    protected override void WndProc(ref Message m) {
      try {
        if (m.Msg == WindowsAPI.WM_WINDOWPOSCHANGING) {
          // WM_WINDOWPOSCHANGING carries a pointer to the pending WINDOWPOS in LParam, so changes
          // written back to that memory alter the move the system is about to make.
          WindowsAPI.WINDOWPOS windowPos = ObdelixMarshal.PtrToWINDOWPOS(m.LParam);
          bool showWindow = (windowPos.flags & WindowsAPI.SWP_SHOWWINDOW) > 0;
          // The check uses the owner's HostVersion and matches v2010 exactly, so no other host
          // version has its show flag filtered.
          if (showWindow && this.Owner.HostVersion == (int)OBDELIXHostVersion.v2010) {
            if (!this.Owner.Visible) {
              Log.AddMessage("EXCLUDE SWP_SHOWWINDOW");
              // Clearing SWP_SHOWWINDOW and copying the struct back to LParam lets the rest of the
              // position change go ahead while the pane stays hidden.
              windowPos.flags &= ~WindowsAPI.SWP_SHOWWINDOW;
              Marshal.StructureToPtr(windowPos, m.LParam, false);
            }
          }
        }
        // Runs for every message, filtered or not, so normal handling still happens.
        base.WndProc(ref m);
      }
      catch (Exception ex) {
        // Message, WParam and LParam are formatted in hex for the log entry.
        string location = string.Format("OBDELIXContainerPaneWD.WndProc({0:x}; {1:x}; {2:x})", m.Msg, (int)m.WParam, (int)m.LParam);
        Log.AddException(ex.Message, location);
        // A zero result is set before the error is passed on, so the message still returns a
        // defined value.
        m.Result = IntPtr.Zero;
        ExceptionManager.ProcessError(ex, this, "WndProc");
      }
    }

    protected override void OnPrint(PaintEventArgs e) {
      if (!(this.AppVersion < OBDELIXHostVersion.v2013))
        this.Painter.FillColor(e.Graphics, e.ClipRectangle, this.BackColor);
      else
        base.OnPrint(e);
    }

    internal override Point GetSkinPartOffset(ObdelixSkinPartKind kind) {
      // On v2013 and later, the header skin part moves one pixel along x for horizontal panes and
      // along y otherwise; other parts and older hosts use the base offset.
      if (!(this.AppVersion < OBDELIXHostVersion.v2013)) {
        if (kind == ObdelixSkinPartKind.Header)
          return (this.PaneLayout == ObdelixPaneLayout.plHorizontal) ? new Point(1, 0) : new Point(0, 1);
      }
      return base.GetSkinPartOffset(kind);
    }
    #endregion
  }
}
