/*
 * Hosts a set of docked forms in a borderless child window beside the host's main window. The
 * header, splitter, buttons and gallery items come from a tree of pane parts, which is drawn into
 * a cached bitmap that PaintTo copies onto the window DC. Layout follows the owner form's layout,
 * region state and user size: RecalcScreenPosition fills ScreenPos and the app window's remaining
 * rectangle, DoResize applies ScreenPos, and a pending splitter offset in fSplitterMove is used up
 * along the way. Mouse handlers hit-test the part tree and drive the splitter ruler, form dragging
 * and floating forms, which are agreed with other windows through custom subclass messages whose
 * replies are compared with 77 (0x4D). Repaints are batched through the fCanvasChanged flag and
 * the BeginUpdate/EndUpdate counter, and InitThemeResources is where the DPI ratio, theme and
 * painter get set up after the owner constructor has run InitializeComponent.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Text;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.IO;
using System.Threading;

namespace ObroVik.Extensions
{
	/// <summary>
	/// Container control that hosts the docked forms of a region.
	/// </summary>
	[ComVisible(false)]
	public class OBDELIXContainerControl:
		#region OBDELIXContainerControl extends
			Control
		#endregion OBDELIXContainerControl extends
	{
		#region Constants
		
		// Constants
		private const int MaxDelayBeforeDrag = 5;
		/// <summary>
		/// Baseline vertical DPI. GetDPIratio divides the measured LOGPIXELSY value by it, and
		/// GetDPISize scales sizes only when the measured DPI is above it.
		/// </summary>
		internal const int PixelsPerInchNormal = 96;
		/// <summary>
		/// Win32 values used as named: the capture-loss message ends a drag, the frame-changed bit
		/// of the main window position is read as its visibility, and the disabled style bit is
		/// tested on the host window.
		/// </summary>
		private const int WM_CAPTURECHANGED = 0x0215;
		private const int SWP_FRAMECHANGED = 0x0020;
		private const uint WS_DISABLED = 0x08000000;
		/// <summary>
		/// Index passed to GetDeviceCaps by PixelsPerInch to read the vertical DPI of the screen.
		/// </summary>
		private const int LOGPIXELSY = 90;
		/// <summary>
		/// wParam codes carried by msgObdelixCommand. WndProc turns the first into a deferred
		/// refresh and the second into releasing the window-update lock taken by
		/// DoMinimizeButtonClick.
		/// </summary>
		private const int GUI_INVALIDATERECT = 266;
		private const int GUI_NORECTSELECTION = 299;
		/// <summary>
		/// wParam values sent to other forms: the first with msgRedesignSupport in
		/// ShowFormFloating, the second with msgObdelixCommand when a minimized pane hides its
		/// floating form.
		/// </summary>
		private const int AEX_FLOAT_SIGNATURE = 2;
		private const int AEX_DSP_HIDE = 144;
		/// <summary>
		/// Item type that IsDockLayout compares against the type given to Initialize; a match
		/// selects the dock branches of the layout code.
		/// </summary>
		private const int ItemTypeDockablePane = 110;

		#endregion Constants

		#region OBDELIXContainerControl private members
		
		// Fields
		private int DelayBeforeDrag = 0;
		/// <summary>
		/// Client point of the last left-button press. OnMouseMove subtracts it from the current
		/// point to get the offset passed to the drag container, and DelayBeforeDrag counts the
		/// moves made before dragging may begin.
		/// </summary>
		private Point fDragMousePos = new Point(0, 0);
		/// <summary>
		/// Pane part under the cursor. It is written through SelectedPart so that the previous part
		/// goes back to the Up state, except in RecreateParts, which drops it directly.
		/// </summary>
		private ObdelixPanePart fSelectedPart = null;
		private ObdelixTaskPanePreset fPreset;
		private OBDELIXForm fObdelixControl = null;
		/// <summary>
		/// Handle of the form currently shown floating over the pane, or zero when none. The
		/// FloatingFormHandle setter hides the old form and floats the new one whenever this
		/// changes.
		/// </summary>
		private IntPtr	fFloatingFormHandle = IntPtr.Zero;
		/// <summary>
		/// Form that drag-over notifications go to. It is derived by the DragSelectedPart setter
		/// and is zero when no part is under the drag.
		/// </summary>
		private IntPtr dragOverFormHandle = IntPtr.Zero;
		private ObdelixPanePart fDragSelectedPart = null;
		/// <summary>
		/// Backing value for the shadowing Visible property, kept in step by Show and Hide.
		/// </summary>
		private bool fVisible = false;
		/// <summary>
		/// Header height already scaled by GetDPISize. The HeaderHeight getter raises it to
		/// HeaderHeightMin when it is smaller.
		/// </summary>
		private int fHeaderHeight;
		private string fTaskCaption;
		private IntPtr	obdelixHandle = IntPtr.Zero;
		private ObdelixAppWindow fAppWindow = null;
		private ObdelixSplitterRuler fSplitterRuler = null;
		private ObdelixRegionDragContainer dragContainer = null;
		private ObdelixHighLightController fHighlightController = null;

		/// <summary>
		/// Set while the part tree is being rebuilt in RecreateParts or ContainerRefresh.
		/// OnMouseMove skips hover hit-testing while it is set.
		/// </summary>
		private bool fUpdating = false;
		/// <summary>
		/// Nesting depth of BeginUpdate calls. EndUpdate posts a repaint only when it drops back to
		/// zero.
		/// </summary>
		private int fUpdateCount = 0;
		/// <summary>
		/// Dirty flag for the cached bitmap. PaintBitmap rebuilds the bitmap while it is set, and
		/// PaintTo clears it after a successful copy.
		/// </summary>
		private bool fCanvasChanged = false;
		/// <summary>
		/// Forces the next DoResize to apply ScreenPos even when its caller did not ask for it. It
		/// is set by NeedResize or when the window's actual rectangle differs from ScreenPos.
		/// </summary>
		private bool fNeedResize = false;

		/// <summary>
		/// The items hosted by this pane. ContainerItems exposes the same object as a List, and
		/// Dispose releases it.
		/// </summary>
		internal ObdelixContainer fContainer = null;
		/// <summary>
		/// Serializes PaintTo. It is created lazily by PaintMutex and closed in Dispose.
		/// </summary>
		private Mutex fPaintMutex = null;
		
		private DropTarget dropTarget = null;
		/// <summary>
		/// Splitter depth used only when there is no owner form; otherwise SplitterDepth returns
		/// the owner's value.
		/// </summary>
		private ObdelixSplitterDepth fSplitterDepth = new ObdelixSplitterDepth(4, 6);
		private SkinPainter painter = null;
		private EventHandler fThemeChanged;
		private ThemeColorIndex fThemeIndex = ThemeColorIndex.Unknown;
		/// <summary>
		/// Chooses where ThemeRefresh takes the colour theme from: the msoTheme object when set, or
		/// the system visual style.
		/// </summary>
		private bool officeThemeAvailable = false;
		/// <summary>
		/// Lazily built item that describes the owner form. Setting it to null forces a rebuild on
		/// the next read of ThisItem.
		/// </summary>
		private OBDELIXContainerItem thisItem = null;
		internal ObdelixMSOTheme msoTheme = null;
		/// <summary>
		/// Data object given by OleDragEnter. OleDragOver takes a COM reference on it, and
		/// OleDragLeave and OleDrop clear it.
		/// </summary>
		private object dropObject = null;
		#endregion OBDELIXContainerControl private members

		#region OBDELIXContainerControl internal members

		/// <summary>
		/// Target position of this pane in parent client coordinates. RecalcScreenPosition computes
		/// it, DoResize applies it, and ShowFormFloating starts the floating form from it.
		/// </summary>
		internal WindowsAPI.WINDOWPOS ScreenPos;
		/// <summary>
		/// Pending splitter offset in pixels set by SetSplitterMove. GetRequiredSize clears both
		/// axes after use, and the dock branches of RecalcScreenPosition clear the axis they store
		/// into the user size.
		/// </summary>
		internal Point fSplitterMove = new Point(0, 0);
		internal ObdelixPanePart fMainParts = null;
		/// <summary>
		/// Cached rendering of the whole pane. It is rebuilt by PaintBitmap and sampled by
		/// OnDrawText for the text background colour.
		/// </summary>
		internal Bitmap fPaneBitmap = null;
		internal bool fIsInspector = false;
		internal int	fStartIndex;
		/// <summary>
		/// True when the newer drawing style is in use. Initialize and InitThemeResources set it
		/// from the host version, and it switches the header offsets and button sizes.
		/// </summary>
		internal bool newDesign = false;
		/// <summary>
		/// Set by RecalcScreenPosition in the dock top and bottom layouts when the available height
		/// minus the header exceeds the stored user height.
		/// </summary>
		internal bool fNeedDockUpdate = false;
		internal bool fHighlighted = false;
		internal ObdelixContextMenu ListControl = null;
		private IntPtr fHostHandle;
		private OBDELIXHostVersion appVersion = OBDELIXHostVersion.vUnknown;
		private int fItemType;
		/// <summary>
		/// Measured vertical DPI. Zero means not yet measured, so the first read of PixelsPerInch
		/// queries the screen.
		/// </summary>
		private int fPixelsPerInch = 0;
		/// <summary>
		/// Ratio of measured DPI to 96, never below 1. It is set by InitThemeResources and used to
		/// scale header, button and icon sizes.
		/// </summary>
		private double fDPIratio =1;

		#endregion OBDELIXContainerControl internal members

		#region OBDELIXContainerControl properties

		/// <summary>
		/// Raised at the end of DoThemeChanged. The synchronized accessors let handlers be added
		/// and removed from other threads without losing updates.
		/// </summary>
		internal event EventHandler OnThemeChanged
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				fThemeChanged += value;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				fThemeChanged -= value;
			}
		}

		internal OBDELIXHostVersion AppVersion
		{
			get { return appVersion; }
		}

		internal SkinPainter Painter
		{
			get { return painter; }
		}

		/// <summary>
		/// Replacing the selection returns the old part to the Up state, so that only the part
		/// under the cursor is drawn hot. Assigning the same part again does nothing, and the new
		/// part's state is left to the caller.
		/// </summary>
		internal ObdelixPanePart SelectedPart
		{
			get { return fSelectedPart; }
			set
			{
				if (fSelectedPart != value)
				{
					if (fSelectedPart != null)
						fSelectedPart.State = OBDELIXDrawControlState.Up;
					fSelectedPart = value;
				}
			}
		}

		/// <summary>
		/// Values outside 0..Count-1 are ignored; for example, with three items a value of 3 or -1
		/// leaves the index unchanged. Reassigning the main part's bounds to its stored bounds
		/// forces the parts to lay out again from the new start index, and the pane is then
		/// repainted at once. OnPaint ignores the empty rectangle it is given.
		/// </summary>
		internal int StartIndex
		{
			get { return fStartIndex; }
			set
			{
				if (fContainer != null)
				{
					if (value < 0) return;
					if (value > fContainer.Count - 1) return;
					fStartIndex = value;
					if (fMainParts != null)
					{
						fMainParts.Bounds = fMainParts.fBounds;
						CanvasChanged();
						using (Graphics g = Graphics.FromHwnd(Handle))
							OnPaint(new PaintEventArgs(g, new Rectangle()));
					}
				}
			}
		}

		/// <summary>
		/// BackColor property
		/// </summary>
		public override Color BackColor
		{
			// Outside the designer the colour comes from the painter's window background, so the
			// value stored by the setter is only seen in design mode or before a painter exists.
			get
			{
				if (!DesignMode && Painter != null)
					return Painter.WndColor.Background;
				return base.BackColor;
			}
			set
			{
				base.BackColor = value;
			}
		}

		/// <summary>
		/// Owner form of the container
		/// </summary>
		public OBDELIXForm Owner
		{
			get { return fObdelixControl; }
		}

		internal ObdelixAppWindow AppWindow
		{
			get { return fAppWindow; }
		}

		internal bool OSCConnected
		{
			get { return fObdelixControl != null ? fObdelixControl.OSCConnected : false; }
		}

		/// <summary>
		/// Caches the window handle on the first read. Reading it creates the native window if it
		/// does not exist yet.
		/// </summary>
		internal IntPtr ObdelixHandle
		{
			get
			{
				if (obdelixHandle == IntPtr.Zero)
					obdelixHandle = Handle;
				return obdelixHandle;
			}
		}

		internal IntPtr FloatingFormHandle
		{
			get { return fFloatingFormHandle; }
			// Order matters here: host window updates are locked, the old floating form is told to
			// hide, the app window is repainted, the host is re-enabled and all parts are reset to
			// Up. Only then is the host disabled and the new form asked to float. If floating
			// fails, the field is reset to zero and the method returns early, and the finally
			// block still releases the update lock.
			set
			{
				if (fFloatingFormHandle != value)
				{
					ObdelixLockWindowUpdate(HostHandle);
					try
					{
						// Only a positive handle value counts as an existing floating form, so a
						// zero field skips the hide step.
						if ((int)fFloatingFormHandle > 0)
						{
							SubclassMessages.msgHideFloating.SendMessage(fFloatingFormHandle, IntPtr.Zero, IntPtr.Zero);
							Utils.PaintAll(Owner.AppWindow.Handle);
							HostEnableWindow(true);
							BeginUpdate();
							fMainParts.ResetState(OBDELIXDrawControlState.Up, null, true);
							CanvasChanged();
							EndUpdate();
						}
						if ((int)value > 0)
						{
							HostEnableWindow(false);
							// The host stays disabled while a form floats. If ShowFormFloating
							// fails, the host is not re-enabled here.
							if (!ShowFormFloating(value))
							{
								fFloatingFormHandle = IntPtr.Zero;
								return;
							}
						}
						fFloatingFormHandle = value;
					}
					finally
					{
						ObdelixLockWindowUpdate(IntPtr.Zero);
					}
				}
			}
		}

		/// <summary>
		/// Handle of the owner form, or zero without an owner. PaintTo clips only when this window
		/// is visible, and drag code uses it as the fallback form to drag.
		/// </summary>
		internal IntPtr FormHandle
		{
			get { return fObdelixControl != null ? fObdelixControl.ObdelixHandle : IntPtr.Zero; }
		}

		/// <summary>
		/// The getter builds the item from the owner's form parameters and asks the container for
		/// the form's picture. The setter first clears the icon of the item being replaced.
		/// </summary>
		internal OBDELIXContainerItem ThisItem
		{
			get
			{
				if (thisItem == null)
				{
					thisItem = new OBDELIXContainerItem(Owner.FormParam);
					if (fContainer != null)
						thisItem.SetIcon(fContainer.GetPictureFromHandle(thisItem.Param.FormHandle));
				}
				return thisItem;
			}
			set
			{
				if (thisItem != null && thisItem.Icon != null)
					thisItem.SetIcon(null);
				thisItem = value;
			}
		}

		internal IntPtr HostHandle
		{
			get { return fHostHandle; }
		}

		/// <summary>
		/// Measured once through a screen DC on this window and released straight away. A zero
		/// result would be measured again on the next read.
		/// </summary>
		internal int PixelsPerInch
		{
			get
			{
				if (fPixelsPerInch == 0)
				{
					IntPtr dc = WindowsAPI.GetDC(Handle);
					fPixelsPerInch = WindowsAPI.GetDeviceCaps(dc, LOGPIXELSY);
					WindowsAPI.ReleaseDC(Handle, dc);
				}
				return fPixelsPerInch;
			}
		}

		internal double DPIratio
		{
			get { return fDPIratio; }
		}

		internal int ItemType
		{
			get { return fItemType; }
		}

		/// <summary>
		/// Setting the index pushes the matching colours into the painter through InitThemeColor,
		/// so a painter must already exist.
		/// </summary>
		internal virtual ThemeColorIndex ThemeIndex
		{
			get { return fThemeIndex; }
			set
			{
				fThemeIndex = value;
				InitThemeColor();
			}
		}

		internal ObdelixPanePart DragSelectedPart
		{
			get { return fDragSelectedPart; }
			// Keeps dragOverFormHandle in step with the part under a drag. No part gives zero. A
			// gallery item gives the form of the container item at its index, or the owner form
			// when that index is outside the container. Other part types leave the previous target
			// in place.
			set
			{
				if (fDragSelectedPart != value)
				{
					fDragSelectedPart = value;
					if (fDragSelectedPart == null)
						dragOverFormHandle = IntPtr.Zero;
					else if (fDragSelectedPart is ObdelixPanePartGalleryItem)
					{
						int Idx = (fDragSelectedPart as ObdelixPanePartGalleryItem).IndexOf();
						OBDELIXContainerItem ContItem = null;
						if (GetPaneItem(Idx, ref ContItem))
							dragOverFormHandle = ContItem.Param.FormHandle;
						else
							dragOverFormHandle = fObdelixControl.ObdelixHandle;
					}
				}
			}
		}

		internal ObdelixRegionDragContainer DragContainer
		{
			get { return dragContainer; }
		}

		internal ObdelixContainer ContainerForm
		{
			get { return fContainer; }
		}

		/// <summary>
		/// Items of the container
		/// </summary>
		public List<OBDELIXContainerItem> ContainerItems
		{
			get { return fContainer; }
		}

		/// <summary>
		/// Hides Control.Visible. Only a real change calls Show or Hide, which reparent the window
		/// as well as changing its visibility.
		/// </summary>
		internal new bool Visible
		{
			get { return fVisible; }
			set
			{
				if (fVisible != value)
				{
					fVisible = value;
					if (value)
						Show();
					else
						Hide();
				}
			}
		}

		/// <summary>
		/// Without an owner this reports Left, so size code still takes a definite branch.
		/// </summary>
		internal OBDELIXWindowLayout FormLayout
		{
			get
			{
				if (fObdelixControl != null)
					return fObdelixControl.ObdelixLayout;
				return OBDELIXWindowLayout.Left;
			}
		}

		internal ObdelixItemType FormItemType
		{
			get
			{
				if (fObdelixControl != null)
					return (ObdelixItemType)fObdelixControl.ItemType;
				return ObdelixItemType.OlUnknown;
			}
		}

		/// <summary>
		/// The pane is vertical only when it is minimized and the owner's layout is a left or right
		/// variant. A pane that is not minimized, or has any other layout, is horizontal.
		/// </summary>
		internal ObdelixPaneLayout PaneLayout
		{
			get
			{
				ObdelixPaneLayout result = ObdelixPaneLayout.plHorizontal;
				if (Owner != null && IsMinimizedState())
				{
					switch (Owner.ObdelixLayout)
					{
						case OBDELIXWindowLayout.Left:
						case OBDELIXWindowLayout.Right:
						case OBDELIXWindowLayout.DockLeft:
						case OBDELIXWindowLayout.DockRight:
							result = ObdelixPaneLayout.plVertical;
							break;
						case OBDELIXWindowLayout.Top:
						case OBDELIXWindowLayout.Bottom:
						case OBDELIXWindowLayout.DockTop:
						case OBDELIXWindowLayout.DockBottom:
							result = ObdelixPaneLayout.plHorizontal;
							break;
					}
				}
				return result;
			}
		}

		/// <summary>
		/// Each known preset sets a header height, 19 for tpsDefault and 26 for tpsXP, before DPI
		/// scaling. Any other preset keeps the current height.
		/// </summary>
		internal ObdelixTaskPanePreset Preset
		{
			get { return fPreset; }
			set
			{
				if (fPreset != value)
				{
					fPreset = value;
					switch (fPreset)
					{
						case ObdelixTaskPanePreset.tpsDefault:
							HeaderHeight = 19;
							break;
						case ObdelixTaskPanePreset.tpsXP:
							HeaderHeight = 26;
							break;
					}
				}
			}
		}

		/// <summary>
		/// The stored value is already scaled. At 120 DPI the ratio is 1.25, so setting 19 stores
		/// 24. A minimized tpsDefault pane has a minimum of round(20*1.25)=25, so the getter
		/// returns 25.
		/// </summary>
		internal virtual int HeaderHeight
		{
			get
			{
				if (fHeaderHeight < HeaderHeightMin)
					return HeaderHeightMin;
				return fHeaderHeight;
			}
			set
			{
				fHeaderHeight = GetDPISize(value);
			}
		}

		/// <summary>
		/// Non-zero only for a minimized pane with the tpsDefault preset.
		/// </summary>
		internal int HeaderHeightMin
		{
			get
			{
				if (Preset == ObdelixTaskPanePreset.tpsDefault && IsMinimizedState())
					return (int)Math.Round(20 * DPIratio);
				return 0;
			}
		}

		/// <summary>
		/// Base sizes in pixels. The task button and icon sizes below are multiplied by DPIratio
		/// and rounded, while this value and the button offset are not scaled.
		/// </summary>
		internal virtual int ScaledButtonHeight
		{
			get { return 17; }
		}

		internal virtual int TaskButtonHeight
		{
			get { return (int)Math.Round(17 * DPIratio); }
		}

		internal virtual int TaskButtonWidth
		{
			get { return (int)Math.Round(17 * DPIratio); }
		}

		internal virtual int TaskButtonOffset
		{
			get { return 4; }
		}

		internal int TaskIconHeight
		{
			get { return (int)Math.Round(16 * DPIratio); }
		}

		internal int TaskIconWidth
		{
			get { return (int)Math.Round(16 * DPIratio); }
		}

		/// <summary>
		/// At 100% the height is 22. Otherwise the scaled value is reduced by 8%: at a ratio of
		/// 1.25, 22*1.25*0.92=25.3, which rounds to 25.
		/// </summary>
		internal virtual int TaskMenuItemHeight
		{
			get
			{
				int result;
				if ((int)Math.Round(DPIratio * 100) != 100)
					result = (int)Math.Round(22 * DPIratio * 0.92);
				else
					result = 22;
				return result;
			}
		}

		/// <summary>
		/// Padding property
		/// </summary>
		public new virtual Padding Padding
		{
			// Layout margins used by GetRequiredSize and RecalcScreenPosition. This class returns
			// zero on every side, so those margin terms add nothing unless a subclass overrides
			// it.
			get { return new Padding(0, 0, 0, 0); }
		}

		/// <summary>
		/// A changed caption marks the canvas dirty and posts WM_PAINT, so the repaint happens on
		/// the next message loop pass rather than now.
		/// </summary>
		internal string TaskCaption
		{
			get { return fTaskCaption; }
			set
			{
				if (value != fTaskCaption)
				{
					fTaskCaption = value;
					CanvasChanged();
					WindowsAPI.PostMessage(Handle, WindowsAPI.WM_PAINT, IntPtr.Zero, IntPtr.Zero);
				}
			}
		}

		/// <summary>
		/// Zero means Show does not move the window in the Z-order and RecalcScreenPosition adds
		/// SWP_NOZORDER. Subclasses can return a window to insert after.
		/// </summary>
		internal virtual IntPtr PositionInZOrder
		{
			get { return IntPtr.Zero; }
		}

		internal virtual ObdelixSplitterDepth SplitterDepth
		{
			get
			{
				if (fObdelixControl != null)
					return fObdelixControl.SplitterDepth;
				return fSplitterDepth;
			}
		}

		internal Point SplitterMove
		{
			get { return fSplitterMove; }
		}

		/// <summary>
		/// FixedSingle gives 1 pixel; None, any other style or no owner give 0.
		/// </summary>
		internal int RegionBorderSize
		{
			get
			{
				int result = 0;
				if (fObdelixControl != null)
				{
					switch (fObdelixControl.RegionBorderStyle)
					{
						case OBDELIXInternalRegionBorderStyle.None:
							result = 0;
							break;
						case OBDELIXInternalRegionBorderStyle.FixedSingle:
							result = 1;
							break;
					}
				}
				return result;
			}
		}

		/// <summary>
		/// The getter adds the owner's normal splitter depth to the owner's width. The setter
		/// subtracts it again only for layouts that are not docked, and writes only when the
		/// owner's EnableSize is false. With a depth of N, a width of 200 reads as 200+N, and
		/// writing 200+N back in the Left layout stores 200.
		/// </summary>
		internal int UserWidth
		{
			get
			{
				if (fObdelixControl != null)
					return fObdelixControl.UserWidth + SplitterDepth.Normal;
				return 0;
			}
			set
			{
				if (fObdelixControl != null)
				{
					int SplitSpace = 0;
					if (!fObdelixControl.IsDockLayout())
						SplitSpace = SplitterDepth.Normal;
					if (!fObdelixControl.EnableSize)
						fObdelixControl.UserWidth = value - SplitSpace;
				}
			}
		}

		/// <summary>
		/// Same rules as UserWidth, applied to the owner's height.
		/// </summary>
		internal int UserHeight
		{
			get
			{
				if (fObdelixControl != null)
				{
					return fObdelixControl.UserHeight + SplitterDepth.Normal;
				}
				return 0;
			}
			set
			{
				if (fObdelixControl != null)
				{
					int SplitSpace = 0;
					if (!fObdelixControl.IsDockLayout())
						SplitSpace = SplitterDepth.Normal;
					if (!fObdelixControl.EnableSize)
						fObdelixControl.UserHeight = value - SplitSpace;
				}
			}
		}

		/// <summary>
		/// A change marks the canvas dirty and repaints immediately through a temporary Graphics,
		/// but only while the window is visible.
		/// </summary>
		internal bool Highlighted
		{
			get { return fHighlighted; }
			set
			{
				if (fHighlighted != value)
				{
					fHighlighted = value;
					CanvasChanged();
					if (WindowsAPI.IsWindowVisible(ObdelixHandle))
					{
						Graphics g = CreateGraphics();
						OnPaint(new PaintEventArgs(g, ClientRectangle));
						g.Dispose();
					}
				}
			}
		}

		/// <summary>
		/// Created on first use and not owned by the creating thread, so the first WaitOne in
		/// PaintTo can acquire it.
		/// </summary>
		internal Mutex PaintMutex
		{
			get
			{
				if (fPaintMutex == null)
					fPaintMutex = new Mutex(false);
				return fPaintMutex;
			}
		}

		internal bool NewDesign
		{
			get { return newDesign; }
		}

		#endregion OBDELIXContainerControl properties


		#region OBDELIXContainerControl construction/destruction

		// Methods
		/// <summary>
		/// OBDELIXContainerControl constructor
		/// </summary>
		protected OBDELIXContainerControl()
		{
			// fVisible already starts false, so the shadowing setter sees no change and neither
			// Show nor Hide runs before the handle exists.
			Visible = false;
		}

		///<summary>
		/// OBDELIXContainerControl constructor
		/// <param name="owner">OBDELIXForm</param>
		/// </summary>
		internal OBDELIXContainerControl(OBDELIXForm owner): this()
		{
			InitializeComponent(owner);
		}

		/// <summary>
		/// Dispose method
		/// </summary>
		/// <param name="disposing"></param>
		protected override void Dispose(bool disposing)
		{
			// Each owned object is disposed and its field set to null, so a second Dispose call
			// skips it. Clearing ThisItem also clears that item's icon.
			if(fHighlightController != null)
			{
				fHighlightController.Dispose();
				fHighlightController = null;
			}
			if(dropTarget != null)
			{
				dropTarget.Dispose();
				dropTarget = null;
			}
			if(fMainParts != null)
			{
				fMainParts.Dispose();
				fMainParts = null;
			}
			if(fPaneBitmap != null)
			{
				fPaneBitmap.Dispose();
				fPaneBitmap = null;
			}
			if (ListControl != null)
			{
				ListControl.MenuItems.Clear();
				ListControl.Dispose();
				ListControl = null;
			}
			if(fContainer != null)
			{
				fContainer.Dispose();
				fContainer = null;
			}
			if(fPaintMutex != null)
			{
				fPaintMutex.Close();
				fPaintMutex = null;
			}
			if (fAppWindow != null)
			{
				fAppWindow.Dispose();
				fAppWindow = null;
			}
			if(painter != null)
			{
				painter.Dispose();
				painter = null;
			}
			if(msoTheme != null)
			{
				msoTheme.DestroyHandle();
				msoTheme = null;
			}
			ThisItem = null;

			base.Dispose(disposing);
		}

		/// <summary>
		/// CreateParams property
		/// </summary>
		protected override System.Windows.Forms.CreateParams CreateParams
		{
			// Created as a zero-size child with no caption and clipped siblings, under the desktop
			// window. Show later moves it under the app window's parent and Hide detaches it
			// again.
			get
			{
				CreateParams result;
				result= base.CreateParams;
				result.Style = WindowsAPI.WS_CHILD | WindowsAPI.WS_CLIPSIBLINGS;
				result.Width = 0;
				result.Height = 0;
				result.Caption = string.Empty;
				result.Parent = WindowsAPI.GetDesktopWindow();
				return result;
			}
		}


		/// <summary>
		/// Records the host window and item type; the item type decides IsDockLayout from now on.
		/// The preset and newDesign follow the host version, and newDesign stays on only when the
		/// owner also reports the matching visual style.
		/// </summary>
		internal virtual void Initialize(int ItemType, IntPtr AHostHandle)
		{
			officeThemeAvailable = appVersion >= OBDELIXHostVersion.v2007;
			fHostHandle = AHostHandle;
			fItemType = ItemType;
			ThisItem = null;
			Preset =  (appVersion < OBDELIXHostVersion.v2003) ? ObdelixTaskPanePreset.tpsDefault : ObdelixTaskPanePreset.tpsXP;
			newDesign = appVersion >= OBDELIXHostVersion.v2007;
			if((newDesign) && (fObdelixControl != null))
				newDesign = fObdelixControl.GetVisualStyle() == ObdelixVisualStyle.Office2007Plus;
		}

		/// <summary>
		/// newDesign is set again here from the given version. The DPI ratio is computed before
		/// ThemeRefresh, and msoTheme is created before it because ThemeRefresh reads
		/// msoTheme.ThemeIndex. The painter is initialized last, after the theme colours it uses
		/// have been set.
		/// </summary>
		internal void InitThemeResources(int officeVersion)
		{
			newDesign = officeThemeAvailable = officeVersion >= (int)OBDELIXHostVersion.v2007;
			if((msoTheme == null) & officeThemeAvailable)
				msoTheme = new ObdelixMSOTheme(this, (OBDELIXHostVersion)officeVersion);
			fDPIratio = GetDPIratio();
			ThisItem = null;
			ThemeRefresh();
			Painter.Initialize();
		}

		#region OBDELIXContainerHost: Support Logic

		/// <summary>
		/// OBDELIXContainerHost - OnInitialized
		/// </summary>
		protected internal virtual void OnInitialized()
		{
		}

		/// <summary>
		/// Fields are mostly assigned directly instead of through their setters, which avoids
		/// repaints, window handle creation and the Preset side effects while the control is still
		/// being built. fCanvasChanged starts true, so the first paint builds the bitmap. Drag-over
		/// handlers are wired only when the owner enables the drag-over-minimize event. The main
		/// part is created last, after the painter and context menu it relies on.
		/// </summary>
		internal virtual void InitializeComponent(OBDELIXForm owner)
		{
			appVersion = (OBDELIXHostVersion)owner.HostVersion;
			this.fPreset =  ObdelixTaskPanePreset.tpsDefault;
			HeaderHeight = 19;
			this.Text = "ObdelixTaskPane";
			this.newDesign = false;
			this.fNeedDockUpdate = false;
			this.fTaskCaption = string.Empty;
			this.fUpdateCount = 0;
			this.fStartIndex = 0;
			this.fContainer = new ObdelixContainer(this);
			this.fVisible = false;
			this.fCanvasChanged = true;
			this.fObdelixControl = owner;

			fAppWindow = new ObdelixAppWindow(owner, this);

			painter = CreatePainter(owner.HostVersion);

			if(fObdelixControl != null && fObdelixControl.EnableOverDragMinimizeEvent())
			{
				this.dropTarget = new DropTarget(this);
				this.DragOver += new DragEventHandler(this.DoDragOver);
				this.DragDrop += new DragEventHandler(this.DoDragDrop);
			}
			TaskCaption = String.Empty;
			this.ForeColor = Color.Black;
			this.ListControl = new ObdelixContextMenu(this);
			this.ListControl.MenuItems.Clear();
			fMainParts = new ObdelixPanePartMain(this, null, 0);
			this.fHighlightController = new ObdelixHighLightController(this);
		}

		/// <summary>
		/// Passes the current theme index to the painter, which must already exist.
		/// </summary>
		internal virtual void InitThemeColor()
		{
			Painter.InitThemeColor(ThemeIndex);
		}

		/// <summary>
		/// ThemesAvailable
		/// </summary>
		/// <returns></returns>
		internal bool ThemesAvailable()
		{
			// The theme library is loaded only to confirm that it is present and is freed at once.
			// The result comes from IsAppThemed, and any exception yields false.
			bool result = false;
			IntPtr hHandle = IntPtr.Zero;
			try
			{
				hHandle = WindowsAPI.LoadLibrary("uxtheme.dll");
				if(hHandle != IntPtr.Zero)
				{
					WindowsAPI.FreeLibrary(hHandle);
					result = WindowsAPI.IsAppThemed();
				}
			}
			catch{}
			return result;
		}

		/// <summary>
		/// At 96 DPI the ratio is 1. At 120 DPI it is 1.25, and at 72 DPI the 0.75 result is raised
		/// to 1, so sizes are never scaled down.
		/// </summary>
		private double GetDPIratio()
		{
			double result = 1.00;
			if(PixelsPerInch == PixelsPerInchNormal) return result;
			result = (double)PixelsPerInch/ (double)PixelsPerInchNormal;
			if (result < 1) result = 1;
			return result;
		}
		/// <summary>
		/// The index is reset to Classic first, so a failure further on leaves a defined theme. The
		/// pane font is built from the system menu font, bold for hosts below v2013 and medium
		/// otherwise. Font failures are swallowed; any other failure is logged.
		/// </summary>
		internal void ThemeRefresh()
		{
			try
			{
				this.fThemeIndex = ThemeColorIndex.Classic;
				try
				{
					WindowsAPI.LogFontStyles logFontStyles = (appVersion < OBDELIXHostVersion.v2013) ? WindowsAPI.LogFontStyles.FW_BOLD : WindowsAPI.LogFontStyles.FW_MEDIUM;
					WindowsAPI.LOGFONT logFont = WindowsAPI.GetSystemFont(WindowsAPI.NCFont.ncMenuFont, logFontStyles);
					// LOGFONT heights can be negative, so the magnitude is tested; for example, -9
					// becomes 11.
					if(Math.Abs(logFont.lfHeight) < 11)
						logFont.lfHeight = 11;
					this.Font = System.Drawing.Font.FromLogFont(logFont);
				}
				catch(Exception)
				{
				}
				// Going through the ThemeIndex setter also pushes the colours into the painter.
				// With the office theme path on but no msoTheme object, the index becomes Unknown.
				if(officeThemeAvailable)
					ThemeIndex = (msoTheme != null) ? msoTheme.ThemeIndex : ThemeColorIndex.Unknown;
				else 
					ThemeIndex = GetUxThemeIndex();
			}
			catch(Exception ex)
			{
				Log.AddException(ex.Message, "ObdelixRefresh");
			}
		}

		/// <summary>
		/// Themes are queried only on NT platforms at version 5.1 or later, and only when visual
		/// styles are in use. The theme file name and colour scheme name are read and matched by
		/// file name prefix and colour name. Any combination that matches nothing stays Classic,
		/// and the theme handle is closed before returning.
		/// </summary>
		internal ThemeColorIndex GetUxThemeIndex()
		{
			ThemeColorIndex result = ThemeColorIndex.Classic;
			IntPtr hTheme = IntPtr.Zero;
			OperatingSystem osInfo = System.Environment.OSVersion;
			bool needTheme = (osInfo.Version.Major == 5 && osInfo.Version.Minor >= 1) || osInfo.Version.Major > 5;
			if(Environment.OSVersion.Platform == PlatformID.Win32NT && needTheme && ThemesAvailable())
				hTheme = WindowsAPI.OpenThemeData(fHostHandle.ToInt32(), "Window");
			if (hTheme != IntPtr.Zero)
			{
				System.Text.StringBuilder ThemeFileName = new System.Text.StringBuilder(255);
				System.Text.StringBuilder ColorBuff	 	= new System.Text.StringBuilder(255);
				System.Text.StringBuilder SizeBuff 		= new System.Text.StringBuilder(255);

				WindowsAPI.GetCurrentThemeName(ThemeFileName, 255, ColorBuff, 255, SizeBuff, 255);
				string themePath	= ThemeFileName.ToString();
				string colorName	= ColorBuff.ToString();
				string themeFile = string.Empty;
				if(ThemeFileName.Length > 0)
				{
					themePath = ThemeFileName.ToString();
					themeFile= Path.GetFileName(themePath).ToUpper();
				}
				if(WindowsAPI.IsThemeActive())
				{
					if(themeFile.StartsWith("LUNA"))
					{
						if(colorName.ToUpper() == "NORMALCOLOR")
							result = ThemeColorIndex.Luna_Blue;
						else if(colorName.ToUpper() == "HOMESTEAD")
							result = ThemeColorIndex.Luna_Olive;
						else if(colorName.ToUpper() == "METALLIC")
							result = ThemeColorIndex.Luna_Silver;
					}
					else if(themeFile.StartsWith("AERO"))
						result = ThemeColorIndex.Aero;
				}
				WindowsAPI.CloseThemeData(hTheme);
			}			
			return result;
		}

		/// <summary>
		/// Factory for the painter; subclasses can return a different painter for a given host
		/// version.
		/// </summary>
		internal virtual SkinPainter CreatePainter(int hostVersion)
		{
			return new SkinPainter(this);
		}

		/// <summary>
		/// Creates the ruler only if none exists. OnMouseUp disposes it, so each splitter drag
		/// needs a new call.
		/// </summary>
		internal void CreateSplitterRuler(Rectangle SplitBounds)
		{
			if (fSplitterRuler == null)
				fSplitterRuler = new ObdelixSplitterRuler(this, SplitBounds);
		}


		internal void DoItemsChanged(int reason)
		{
			if(fObdelixControl != null)
				fObdelixControl.DoItemsChanged(reason);
		}
		
		/// <summary>
		/// Moves the window under the app window's parent and applies the Z-order position when one
		/// is given, without moving, sizing or activating it. Visibility and the dirty flag change
		/// only when the window is not already visible.
		/// </summary>
		internal void Show()
		{
			WindowsAPI.SetParent(ObdelixHandle, fObdelixControl.AppWindow.Parent);
			if(PositionInZOrder != IntPtr.Zero)
				WindowsAPI.SetWindowPosAndRestoreStyle(ObdelixHandle, PositionInZOrder, 0, 0, 0, 0, 
					WindowsAPI.SWP_NOMOVE | WindowsAPI.SWP_NOSIZE | WindowsAPI.SWP_NOACTIVATE);
			if (!WindowsAPI.IsWindowVisible(Handle))
			{
				base.Visible = true;
				fVisible = true;
				CanvasChanged();
			}
		}
		
		/// <summary>
		/// Detaches the window from its parent and clears the highlight flag without repainting, so
		/// a later Show starts unhighlighted.
		/// </summary>
		internal void Hide()
		{
			base.Visible = false;
			fVisible = false;
			WindowsAPI.SetParent(ObdelixHandle, IntPtr.Zero);
			fHighlighted = false;
		}

		/// <summary>
		/// Non-positive sizes are ignored. The bitmap is rebuilt only when the canvas is dirty or
		/// no bitmap exists, as background plus part tree. The dirty flag is not cleared here;
		/// PaintTo clears it after copying.
		/// </summary>
		internal void PaintBitmap(int AWidth, int AHeight)
		{
			if (AWidth <= 0 || AHeight <= 0) return;
			if (fCanvasChanged || fPaneBitmap == null)
			{
				if (fPaneBitmap != null)
				{
					fPaneBitmap.Dispose();
					fPaneBitmap = null;
				}
				Rectangle ClipRect = new Rectangle(0, 0, Width, Height);
				fPaneBitmap = new Bitmap(AWidth, AHeight);
				Graphics g = Graphics.FromImage(fPaneBitmap);
				try
				{
					Painter.DrawBackGround(g, ClipRect);
					if(fMainParts != null)
						fMainParts.Paint(g);
				}
				finally
				{
					g.Dispose();
				}
			}
		}



		#endregion OBDELIXContainerHost: Support Logic

		#endregion OBDELIXContainerControl construction/destruction


		/// <summary>
		/// Draws the contents of the control to a given Device Context.
		/// The virtualized surface is copied to a give x and y position on the
		/// destination context dc.
		/// </summary>
		internal void PaintTo(IntPtr destDC, int X, int Y)
		{
			// Waits at most two seconds for the paint mutex. On timeout nothing is drawn and the
			// mutex is not released, because it was never acquired.
			if (!PaintMutex.WaitOne(2000, false))
			{
				//check the return value for the call
				//to the Wait Method. If the Wait call was
				//very slow the Time-Out interval may have
				//expired, and if this is the case, you should not
				//proceed or a deadlock may occur
				return;
			}
			else
			{
				if(destDC != IntPtr.Zero)

				{
					Rectangle rect	= new Rectangle(X, Y, Width, Height);
					
					//any region we compute should not be bigger than our control size.
					if (rect.Width > 0  && rect.Height > 0)
					{
						// The region covers the pane at the destination offset and is handed to
						// the part tree before the bitmap is drawn. Clipping is applied only while
						// the owner form's window is visible.
						Region clipRegion = new Region(rect);
						Graphics g  = Graphics.FromHdc(destDC);
						PaintBitmap(rect.Width, rect.Height);

						try
						{
							if(fMainParts != null)
								fMainParts.UpdateRegion(clipRegion,X,Y );
						}

						finally
						{
							if (WindowsAPI.IsWindowVisible(FormHandle))
								g.SetClip(clipRegion, System.Drawing.Drawing2D.CombineMode.Replace);
							g.DrawImage(fPaneBitmap, X, Y);
							g.Dispose();
							clipRegion.Dispose();
						}
						// Cleared only after a copy of non-zero size, so a zero-size pane keeps
						// its pending repaint.
						fCanvasChanged = false;
					}
				}
			}
			PaintMutex.ReleaseMutex();
		}
		#region OBDELIXContainerControl: Manipulation

		/// <summary>
		/// Fills a fresh HitTestInfo from the part tree; without a main part it returns the empty
		/// result.
		/// </summary>
		protected HitTestInfo HitTest(Point hitPoint)
		{
			HitTestInfo result = new HitTestInfo();
			if (fMainParts != null)
				fMainParts.UpdateHitTest(result, hitPoint);
			return result;
		}
		#endregion OBDELIXContainerControl: Manipulation

		#region OBDELIXContainerControl: Events Handler
		/// <summary>
		/// WndProc
		/// </summary>
		/// <param name="m"></param>
		protected override void WndProc(ref Message m)
		{
			// Messages that return early skip base.WndProc. Every exception is logged and passed
			// to ExceptionManager instead of escaping the window procedure.
			try
			{
				System.Drawing.Point pt;
				System.Windows.Forms.HandledMouseEventArgs e;
				// Lets OnSetCursor claim the message. Returning 1 stops the default cursor from
				// being set; the base OnSetCursor claims nothing.
				if (m.Msg == WindowsAPI.WM_SETCURSOR)
				{
					pt = PointToClient(Control.MousePosition);
					e = new HandledMouseEventArgs(MouseButtons, 0, pt.X, pt.Y, 0, false);
					OnSetCursor(e);

					if(e.Handled == true) 
					{ 
						m.Result = (IntPtr)1; 
						return; 
					}

				}
				else if (m.Msg == (int)SubclassMessages.msgObdelixCommand)
				{
					if (m.WParam.ToInt32() == GUI_INVALIDATERECT)
					{
						// lParam is the POINT buffer allocated by the deferred branch of
						// PostObdelixRefresh, which frees it in this call.
						PostObdelixRefresh(0,0, true, m.LParam);
					}
					else if (m.WParam.ToInt32() == GUI_NORECTSELECTION)
					{
						// Releases the update lock that DoMinimizeButtonClick took before posting
						// this code, after the state change has been processed.
						WindowsAPI.LockWindowUpdate(System.IntPtr.Zero);
					}
				}
				else if (m.Msg == WindowsAPI.WM_ERASEBKGND)
				{
					// Reporting the background as erased avoids a fill that the full-size bitmap
					// would paint over anyway, which would cause flicker.
					m.Result = (IntPtr)1;
					return;
				}
				else if (m.Msg == WindowsAPI.WM_WINDOWPOSCHANGED)
				{
					// A new non-zero size rebuilds the part tree for that size. The message still
					// goes on to base.WndProc.
					WindowsAPI.WINDOWPOS wPos = (WindowsAPI.WINDOWPOS)Marshal.PtrToStructure(m.LParam, typeof(WindowsAPI.WINDOWPOS));
					if (wPos.cx > 0 && wPos.cy > 0)
					{
							RecreateParts(wPos.cx, wPos.cy);
					}
				}
				else if (m.Msg == (int)SubclassMessages.msgRedesignSupport)
				{
					// Replies 77 when the owner supports the version passed in wParam and 0
					// otherwise. The same reply value is what ShowFormFloating expects from other
					// forms.
					m.Result = (IntPtr)0;
					if (IsRedesignSupport((int)m.WParam))
						m.Result = (IntPtr)77;
					return;
				}
				else if (m.Msg == (int)SubclassMessages.msgContainerShowFloating)
				{
					// wParam is the form to float. The reply is 77 whether or not the float
					// succeeded.
					FloatingFormHandle = m.WParam ;
					m.Result = (IntPtr) 77;
					return;
				}
				else if (m.Msg == (int)SubclassMessages.msgContainerHideFloating)
				{
					// Only the form now floating may ask to be hidden. While the host window
					// carries the disabled style the request is dropped and the message is not
					// passed on.
					if (m.WParam == FloatingFormHandle)
					{
						ulong HostStyle = (ulong)(long)WindowsAPI.GetWindowLongCheckUnicode(HostHandle, WindowsAPI.GWL_STYLE);
						bool isDisabled = (HostStyle & WS_DISABLED) != 0;
						if ((HostHandle != IntPtr.Zero) && (isDisabled))
							return;
						FloatingFormHandle = System.IntPtr.Zero; 
					}
				}
				else if (m.Msg == WM_CAPTURECHANGED)
				{
					// Losing mouse capture ends any form drag, so no drag container is left
					// behind.
					if (dragContainer != null)
					{
						dragContainer.Dispose();
						dragContainer = null;
					}
				}
				else if (m.Msg == WindowsAPI.WM_THEMECHANGED)
				{
					DoThemeChanged();
				}
				base.WndProc(ref m);
			}
			catch (Exception ex)
			{
				Log.AddException(ex.Message,"");
				ExceptionManager.ProcessError(ex, this, "WndProc");
			}
		}

		internal virtual void HostEnableWindow(bool enabled)
		{
			WindowsAPI.EnableWindow(AppWindow.Handle, enabled);
		}

		internal virtual void OffsetPanePosition()
		{
		}
		#endregion OBDELIXContainerControl: Events Handler

		#region OBDELIXContainerControl: Helpers

		//sync simulator of wmPaint messages
		internal void SyncObdelixRefresh() 
		{
			// Lets the app window refresh, then pumps only the pending WM_PAINT messages of this
			// thread so they are handled before returning. Each message is first peeked without
			// removing it, to learn its window, and then removed and dispatched with the ANSI or
			// Unicode call that matches that window. The update lock on the app window's parent is
			// released in finally.
			if (fAppWindow != null)
			{
				ObdelixLockWindowUpdate(fAppWindow.Parent);
				try
				{
					fAppWindow.ObdelixRefresh();
					//synchronization
					WindowsAPI.MSG mSg;
					while (WindowsAPI.PeekMessageA(out mSg, new System.Runtime.InteropServices.HandleRef(null, IntPtr.Zero), (uint)WindowsAPI.WM_PAINT, (uint)WindowsAPI.WM_PAINT, (uint)0)) 
					{
						if (WindowsAPI.IsWindowUnicode(mSg.hwnd)) 
						{
							if (WindowsAPI.PeekMessageW(out mSg, new System.Runtime.InteropServices.HandleRef(null, IntPtr.Zero), (uint)WindowsAPI.WM_PAINT, (uint)WindowsAPI.WM_PAINT, (uint)1)) 
							{
								WindowsAPI.DispatchMessageW(ref mSg);
							}
						}
						else 
						{
							if (WindowsAPI.PeekMessageA(out mSg, new System.Runtime.InteropServices.HandleRef(null, IntPtr.Zero), (uint)WindowsAPI.WM_PAINT, (uint)WindowsAPI.WM_PAINT, (uint)1)) 
							{
								WindowsAPI.DispatchMessageA(ref mSg);
							}
						}
					}
				}
				finally
				{
					ObdelixLockWindowUpdate(IntPtr.Zero);
				}
			}
		}

		/// <summary>
		/// With needProcess set, the offset is taken from lParam, whose buffer is then freed, or
		/// from the arguments. It is held as the splitter move for one synchronous refresh and then
		/// reset to zero. Otherwise the offset is copied into a global buffer and posted to this
		/// window; the WndProc handler comes back here with needProcess set and frees it.
		/// </summary>
		internal void PostObdelixRefresh(int offsetX, int offsetY, bool needProcess, IntPtr lParam)
		{
			WindowsAPI.POINT ptClient;
			ptClient = new WindowsAPI.POINT();
			if (needProcess)
			{
				if (lParam != IntPtr.Zero)
				{
					ptClient = (WindowsAPI.POINT)Marshal.PtrToStructure(lParam, typeof(WindowsAPI.POINT));
					SetSplitterMove(ptClient.X, ptClient.Y);
					Marshal.FreeHGlobal(lParam);
				}
				else
					SetSplitterMove(offsetX, offsetY);
				SyncObdelixRefresh();
				SetSplitterMove(0,0);
			}
			else
			{
				ptClient.X = offsetX;
				ptClient.Y = offsetY;
				IntPtr ClientPos = Marshal.AllocHGlobal(Marshal.SizeOf(ptClient));
				Marshal.StructureToPtr(ptClient, ClientPos, false);
				WindowsAPI.PostMessage(ObdelixHandle, (int)SubclassMessages.msgObdelixCommand, (IntPtr)GUI_INVALIDATERECT, 
					ClientPos);
			}
		}

		/// <summary>
		/// Virtual so subclasses can lock differently; passing zero releases the lock.
		/// </summary>
		internal virtual bool ObdelixLockWindowUpdate(IntPtr HwndLock)
		{
			return WindowsAPI.APILockWindowUpdate(HwndLock);

		}

	
		//sends floating message so that the host floats the window hFloatingForm, using myself as the reference window.
		internal bool ShowFormFloating(IntPtr formHandle)
		{
			// The form starts at this pane's screen position. Unless it answers 77 to the redesign
			// query, its origin is moved by the header height into the pane: for a Left layout
			// with a 26-pixel header, x 100 becomes 126. Bottom layouts also clamp the height to
			// the main window; a height of 500 over a main height of 400 moves y down by 100 and
			// sets the height to 400.
			WindowsAPI.WINDOWPOS FloatPos = ScreenPos;
			//locate the origin of the floating form window of the host to the origin of the dockable window. 
			if((int)SubclassMessages.msgRedesignSupport.SendMessage(formHandle, (IntPtr)AEX_FLOAT_SIGNATURE, IntPtr.Zero) != 77)
			{
				int HeaderOffset= HeaderHeight;
				switch (FormLayout)
				{
					case OBDELIXWindowLayout.Left	:
					case OBDELIXWindowLayout.DockLeft	:
						FloatPos.x += HeaderOffset;
						break;
					case OBDELIXWindowLayout.Right	:
					case OBDELIXWindowLayout.DockRight	:
						FloatPos.x -= HeaderOffset;
						break;
					case OBDELIXWindowLayout.Top	:
					case OBDELIXWindowLayout.DockTop	:
						FloatPos.y += HeaderOffset;
						break;
					case OBDELIXWindowLayout.Bottom	:
					case OBDELIXWindowLayout.DockBottom	:
						FloatPos.y -= HeaderOffset;
						if(FloatPos.cy > fAppWindow.MainPos.cy)
						{
							FloatPos.y +=(FloatPos.cy- fAppWindow.MainPos.cy); 
							FloatPos.cy = fAppWindow.MainPos.cy;

						}
						break;
				}
			}
			bool Result = false;
			// Dock layouts ignore the offset and use this window's position in the host's client
			// area instead.
			if(fObdelixControl != null && fObdelixControl.IsDockLayout())
			{
				WindowsAPI.RectToWindowPos(WindowsAPI.GetClientPos (HostHandle, ObdelixHandle), ref FloatPos);					
			}


			// The buffer is valid only for the synchronous send and is freed right after. Success
			// means the form replied 0x4D.
			IntPtr FP = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WindowsAPI.WINDOWPOS)));
			Marshal.StructureToPtr(FloatPos, FP, false);
			Result = SubclassMessages.msgShowFloating.SendMessage(formHandle, ObdelixHandle, FP) == (IntPtr)0x4D;
			Marshal.FreeHGlobal(FP);
			return Result;
		}

		//This method is called when the host as moved his window by user request.
		internal void UpdateFormPosition(Rectangle ABounds)
		{
			// The local ScreenPos hides the field, so only the owner's stored position changes;
			// this pane's layout is not touched.
			if (fObdelixControl != null)
			{
				WindowsAPI.WINDOWPOS ScreenPos;
				ScreenPos = new WindowsAPI.WINDOWPOS();
				ScreenPos.x = ABounds.Left;
				ScreenPos.y = ABounds.Top;
				ScreenPos.cx = ABounds.Width;
				ScreenPos.cy = ABounds.Height;
				fObdelixControl.ScreenPos = ScreenPos;
			}
		}

		internal virtual void UpdateAppScrollBar()
		{
		}

		/// <summary>
		/// Computes the size this pane needs along its layout axis and uses up the pending splitter
		/// offset. The splitter space is the normal depth, the collapsed depth when hidden, or 4
		/// when minimized. Left adds the splitter move and Right subtracts it: a width of 204 with
		/// a move of 10 gives 214 on the Left and 194 on the Right. Injected owners keep the moved
		/// size as their new user size.
		/// </summary>
		internal void GetRequiredSize(ref Size ASize)
		{
			Padding margins = Padding;
			int SplitSpace = SplitterDepth.Normal;
			ObdelixInternalRegionState RegionState =  fObdelixControl.FormRegion.State;
			if(RegionState == ObdelixInternalRegionState.ssHidden)
				SplitSpace = SplitterDepth.Collapsed;
			else if(RegionState == ObdelixInternalRegionState.ssMinimized)	
				SplitSpace = 4;

			int HeaderSpace = 0;
			if (IsHeaderPresent()) HeaderSpace = HeaderHeight;
			ASize.Width = 0;
			ASize.Height = 0;
			switch (FormLayout)
			{
				case OBDELIXWindowLayout.Client	:
					if(fObdelixControl.IsClientLayout)
					{
						// In client layout the pane needs height only when it hosts more than one
						// form; one form or none needs no strip.
						if(ContainerForm.Count <= 1)
							ASize.Height = 0;
						else 
						ASize.Height = HeaderSpace + SplitSpace + margins.Top + margins.Bottom + 1;
					}
					else
					{
						WindowsAPI.RECT rect;
						WindowsAPI.GetWindowRect(HostHandle, out rect);
						ASize.Width = rect.Right - rect.Left;
					}
					break;
				case OBDELIXWindowLayout.Left	:
					ASize.Width = UserWidth + SplitterMove.X;
					if (SplitterMove.X != 0 && fObdelixControl.Injected)
						UserWidth = ASize.Width;
					// Hidden and minimized states replace the computed width: the splitter alone,
					// or header plus splitter.
					switch (fObdelixControl.FormRegion.State)
					{
						case ObdelixInternalRegionState.ssHidden:
							ASize.Width = SplitSpace;
							break;
						case ObdelixInternalRegionState.ssMinimized:
							ASize.Width = HeaderSpace + SplitSpace;
							break;
					}
					ASize.Width += margins.Left + margins.Right;
										break;
				case OBDELIXWindowLayout.Right	:
					ASize.Width = UserWidth - SplitterMove.X;
					if (SplitterMove.X != 0 && fObdelixControl.Injected)
						UserWidth = ASize.Width;
					switch (fObdelixControl.FormRegion.State)
					{
						case ObdelixInternalRegionState.ssHidden:
							ASize.Width = SplitSpace;
							break;
						case ObdelixInternalRegionState.ssMinimized:
							ASize.Width = HeaderSpace + SplitSpace;
							break;
					}
					ASize.Width += margins.Left + margins.Right;
					break;
				case OBDELIXWindowLayout.Top	:
					ASize.Height = UserHeight + SplitterMove.Y;
					if (SplitterMove.Y != 0 && fObdelixControl.Injected)
						UserHeight = ASize.Height;

					// Top and bottom panes add the header on top of the user height before the
					// state overrides; without a header, HeaderSpace is 0.
					if (IsHeaderPresent()) ASize.Height += HeaderSpace;
					switch (fObdelixControl.FormRegion.State)
					{
						case ObdelixInternalRegionState.ssHidden:
							ASize.Height = SplitSpace;
							break;
						case ObdelixInternalRegionState.ssMinimized:
							ASize.Height = HeaderSpace + SplitSpace;
							break;
					}
					ASize.Height += margins.Top + margins.Bottom;
					break;
				case OBDELIXWindowLayout.Bottom	:
					ASize.Height = UserHeight - SplitterMove.Y;
					if (SplitterMove.Y != 0 && fObdelixControl.Injected)
						UserHeight = ASize.Height;
					if (IsHeaderPresent()) ASize.Height +=  HeaderSpace;
					switch (fObdelixControl.FormRegion.State)
					{
						case ObdelixInternalRegionState.ssHidden:
							ASize.Height = SplitSpace;
							break;
						case ObdelixInternalRegionState.ssMinimized:
							ASize.Height = HeaderSpace + SplitSpace;
							break;
					}
					ASize.Height += margins.Top + margins.Bottom;
					break;
				default:
					break;
			}
			// The offset is applied once, so later calls see no move until SetSplitterMove is
			// called again.
			fSplitterMove.X = 0;
			fSplitterMove.Y = 0;
		}
		
		/// <summary>
		/// Scales only above 96 DPI: at 120 DPI a size of 19 becomes round(23.75)=24. At 96 DPI or
		/// lower the size is returned unchanged.
		/// </summary>
		internal int GetDPISize(int size)
		{
			return PixelsPerInch > PixelsPerInchNormal? (int)Math.Round(size*DPIratio): size;
		}

		internal virtual int GetExistingLayouts()
		{
			return 0;
		}

		/// <summary>
		/// Only the header has an offset; other kinds get (0,0). The newer style uses (1,1). The
		/// older style uses (2,2) for the tpsXP preset and, for tpsDefault, (1,1) when minimized
		/// and otherwise (0,1) or (1,0) by pane orientation.
		/// </summary>
		internal virtual Point GetSkinPartOffset(ObdelixSkinPartKind kind)
		{
			Point Result;
			Result = new Point();
			switch (kind)
			{
				case ObdelixSkinPartKind.Header: 
					if(!NewDesign)
					{
						Result = new Point(2, 2);
						if (Preset == ObdelixTaskPanePreset.tpsDefault)
						{
							if(IsMinimizedState())
								Result = new Point(1, 1);
							else
							{
								if (PaneLayout == ObdelixPaneLayout.plVertical)
									Result = new Point(0, 1);
								else
									Result = new Point(1, 0);
							}
						}
					}
					else
						Result = new Point(1, 1);
					break;
			} //case
			return Result;
		}

		/// <summary>
		/// Returns the given window's rectangle in screen coordinates; subclasses can narrow the
		/// area.
		/// </summary>
		internal virtual WindowsAPI.RECT GetSuperGridArea(IntPtr hostHandle)
		{
			WindowsAPI.RECT rect;
			WindowsAPI.GetWindowRect(hostHandle, out rect);
			return rect;
		}


		/// <summary>
		/// Starts from the app window's main position and splits it between this pane (ScreenPos)
		/// and what remains for the app window (fAppWindow.ScreenPos). The frame-changed bit of the
		/// main position is read as whether the main window is visible. The minimum size is 10, or
		/// header plus splitter plus 1 when a header is shown. The method does nothing until the
		/// app window has a handle.
		/// </summary>
		internal  virtual void RecalcScreenPosition()
		{
			if(fAppWindow != null && fAppWindow.Handle != System.IntPtr.Zero)
			{
				fNeedDockUpdate = false;
				bool mainIsVisible = ((fAppWindow.MainPos.flags & SWP_FRAMECHANGED) != 0);
				Padding margins = Padding;
				ObdelixInternalRegionState RegionState = fObdelixControl.FormRegion.State;
				int SplitSpace = SplitterDepth.Normal;
				if(RegionState == ObdelixInternalRegionState.ssHidden)
					SplitSpace = SplitterDepth.Collapsed;
				else if(RegionState == ObdelixInternalRegionState.ssMinimized)	
					SplitSpace = 4;

				int HeaderSpace	= 0;
				int MinSize = 10;
				if (IsHeaderPresent())
				{
					HeaderSpace = HeaderHeight;
					MinSize = HeaderSpace+SplitSpace+1;
				}
				ScreenPos = fAppWindow.MainPos;
				fAppWindow.ScreenPos = fAppWindow.MainPos;
				// Docked panes take the whole main rectangle. The app window's rectangle collapses
				// at its far edge to 1 pixel for v2013 hosts and later, and to 0 for older ones. A
				// pending splitter move is turned into the stored user size and cleared.
				if(IsDockLayout())
				{
				if(appVersion >= OBDELIXHostVersion.v2013)
				{
						switch (fObdelixControl.ObdelixLayout)
						{
						case OBDELIXWindowLayout.DockLeft	:
							AppWindow.ScreenPos.y += AppWindow.ScreenPos.cy;
							AppWindow.ScreenPos.cy = 1;
							if(SplitterMove.X != 0 && !IsMinimizedState())
							{
								UserWidth =(ScreenPos.cx - (margins.Left + SplitSpace));
								fSplitterMove.X = 0;
							}
							break;
						case OBDELIXWindowLayout.DockRight	:
							AppWindow.ScreenPos.y += AppWindow.ScreenPos.cy;
							AppWindow.ScreenPos.cy = 1;
							if(SplitterMove.X != 0 && !IsMinimizedState())
							{
								UserWidth =(ScreenPos.cx - (margins.Right + SplitSpace));
								fSplitterMove.X = 0;
							}
							break;
						case OBDELIXWindowLayout.DockTop	:
							AppWindow.ScreenPos.x += AppWindow.ScreenPos.cx;
							AppWindow.ScreenPos.cx = 1;
							if(SplitterMove.Y != 0 && !IsMinimizedState())
							{
								UserHeight = ScreenPos.cy - HeaderSpace -(margins.Top + SplitSpace);
								fSplitterMove.Y = 0;
							}
							// The dock update flag is raised when resizing is enabled and the
							// height left after the header exceeds the stored user height.
							if(EnableUserResize())
								fNeedDockUpdate = ScreenPos.cy - HeaderSpace >  UserHeight;
							break;
						case OBDELIXWindowLayout.DockBottom	:
							AppWindow.ScreenPos.x += AppWindow.ScreenPos.cx;
							AppWindow.ScreenPos.cx = 1;
							if(SplitterMove.Y != 0 && !IsMinimizedState())
							{
								UserHeight = ScreenPos.cy - HeaderSpace -(margins.Bottom + SplitSpace);
								fSplitterMove.Y = 0;
							}
							if(EnableUserResize())
								fNeedDockUpdate = ScreenPos.cy - HeaderSpace > UserHeight;
							break;
						}
				}
					else
					{
						switch (fObdelixControl.ObdelixLayout)
						{
							case OBDELIXWindowLayout.DockLeft	:
								fAppWindow.ScreenPos.x += fAppWindow.ScreenPos.cx;
								fAppWindow.ScreenPos.cx = 0;
								if(SplitterMove.X != 0 && !IsMinimizedState())
								{
									UserWidth =(ScreenPos.cx - (margins.Left + SplitSpace));
									fSplitterMove.X = 0;
								}
								break;
							case OBDELIXWindowLayout.DockRight	:
								fAppWindow.ScreenPos.cx = 0;
								if(SplitterMove.X != 0 && !IsMinimizedState())
								{
									UserWidth =(ScreenPos.cx - (margins.Right + SplitSpace));
									fSplitterMove.X = 0;
								}
								break;
							case OBDELIXWindowLayout.DockTop	:
								fAppWindow.ScreenPos.y += fAppWindow.ScreenPos.cy;
								fAppWindow.ScreenPos.cy = 0;
								if(SplitterMove.Y != 0 && !IsMinimizedState())
								{
									UserHeight = ScreenPos.cy - HeaderSpace -(margins.Top + SplitSpace);
									fSplitterMove.Y = 0;
								}
								if(EnableUserResize())
									fNeedDockUpdate = ScreenPos.cy - HeaderSpace >  UserHeight;
								break;
							case OBDELIXWindowLayout.DockBottom	:
								fAppWindow.ScreenPos.cy = 0;
								if(SplitterMove.Y != 0 && !IsMinimizedState())
								{
									UserHeight = ScreenPos.cy - HeaderSpace -(margins.Bottom + SplitSpace);
									fSplitterMove.Y = 0;
								}
								if(EnableUserResize())
									fNeedDockUpdate = ScreenPos.cy - HeaderSpace > UserHeight;
								break;
						}
					}
				}
				else
				{
					switch (fObdelixControl.ObdelixLayout)
					{
						case OBDELIXWindowLayout.Client	:
							// In client layout with a header, the pane is a strip at the top and
							// the app window gets the rest below it. Without a header the pane has
							// zero size.
							if(fObdelixControl.IsClientLayout)
							{
								if (IsHeaderPresent())
								{
									ScreenPos.cy = HeaderSpace+SplitSpace+margins.Top + margins.Bottom + 1;
									AppWindow.ScreenPos.y += ScreenPos.cy;
									AppWindow.ScreenPos.cy -= ScreenPos.cy;
							}
								else
								{
									ScreenPos.cx = 0;
									ScreenPos.cy = 0;
								}
							}
							else
							{
								fObdelixControl.fSplitterStyle = 0;
								fAppWindow.ScreenPos.cx = 0;
							}
							break;
						case OBDELIXWindowLayout.Left	:
							// The width is the user width plus the splitter move, clamped to
							// between 10 and the main width minus 10. With a main width of 800,
							// 900 becomes 790 and 5 becomes 10; after a splitter move, the clamped
							// value is also stored as the user width. Hidden and minimized states
							// then override the width.
							ScreenPos.cx = UserWidth + SplitterMove.X;
							if (mainIsVisible)
							{
								ScreenPos.x = Left; 
								fAppWindow.MainPos.x = ScreenPos.x;
								fAppWindow.MainPos.cx += ScreenPos.cx;
							}
							if (fSplitterMove.X != 0 && fObdelixControl.Injected) UserWidth = ScreenPos.cx;
							if(ScreenPos.cx > fAppWindow.MainPos.cx - 10)
							{
								ScreenPos.cx = fAppWindow.MainPos.cx - 10;
								if(SplitterMove.X != 0) UserWidth = ScreenPos.cx;
							}
							else if (ScreenPos.cx < 10)
							{
								ScreenPos.cx = 10;
								if(SplitterMove.X != 0) UserWidth = ScreenPos.cx;
							}
							switch (fObdelixControl.FormRegion.State)
							{
								case ObdelixInternalRegionState.ssHidden:
									ScreenPos.cx = SplitSpace;
									break;
								case ObdelixInternalRegionState.ssMinimized:
									ScreenPos.cx = HeaderSpace + SplitSpace;
									break;
							}
							ScreenPos.cx += margins.Left + margins.Right;
							// Convert.ToByte turns the negated visibility flag into 1 or 0. With
							// the main window hidden and a pane width of 204 on a main rectangle
							// at x 0, width 800, the app window moves to x 204 with width 596. A
							// visible main window leaves it unchanged.
							AppWindow.ScreenPos.x += ScreenPos.cx * Convert.ToByte(!mainIsVisible);
							AppWindow.ScreenPos.cx -= ScreenPos.cx * Convert.ToByte(!mainIsVisible);
							break;
						case OBDELIXWindowLayout.Right	:
							ScreenPos.cx = UserWidth - SplitterMove.X;
							if (mainIsVisible)
								fAppWindow.MainPos.cx += ScreenPos.cx;
							if (fSplitterMove.X != 0 && fObdelixControl.Injected) UserWidth = ScreenPos.cx;
							if(ScreenPos.cx > fAppWindow.MainPos.cx - 10)
							{
								ScreenPos.cx = fAppWindow.MainPos.cx - 10;
								if(SplitterMove.X != 0) UserWidth = ScreenPos.cx;
							}
							else if (ScreenPos.cx < 10)
							{
								ScreenPos.cx = 10;
								if(SplitterMove.X != 0) UserWidth = ScreenPos.cx;
							}
							switch (fObdelixControl.FormRegion.State)
							{
								case ObdelixInternalRegionState.ssHidden:
									ScreenPos.cx = SplitSpace;
									break;
								case ObdelixInternalRegionState.ssMinimized:
									ScreenPos.cx = HeaderSpace + SplitSpace;
									break;
							}
							ScreenPos.cx += margins.Left + margins.Right;
							// A right pane sits against the right edge of the main rectangle, at x
							// = main x + main width - pane width.
							ScreenPos.x = fAppWindow.MainPos.x + fAppWindow.MainPos.cx - ScreenPos.cx;
							fAppWindow.ScreenPos.cx -= ScreenPos.cx * Convert.ToByte(!mainIsVisible);
							break;
						case OBDELIXWindowLayout.Top	:
							ScreenPos.cy = UserHeight + SplitterMove.Y;
							if (mainIsVisible)
							{
								ScreenPos.y = Top; 
								fAppWindow.MainPos.y = ScreenPos.y;
								fAppWindow.MainPos.cy += ScreenPos.cy;
							}
							if (SplitterMove.Y != 0 && fObdelixControl.Injected)
								UserHeight = ScreenPos.cy;
							// The header is added before clamping. When the clamp changes the
							// height, the stored user height is the clamped value minus the
							// header.
							if (IsHeaderPresent()) ScreenPos.cy += HeaderSpace;
							if(ScreenPos.cy > fAppWindow.MainPos.cy - 10)
							{
								ScreenPos.cy = fAppWindow.MainPos.cy - 10;
								if(SplitterMove.Y != 0) UserHeight = ScreenPos.cy - HeaderSpace;
							}
							else if (ScreenPos.cy < MinSize)
							{
								ScreenPos.cy = MinSize;
								if(SplitterMove.Y != 0) UserHeight = ScreenPos.cy - HeaderSpace;
							}
							switch (fObdelixControl.FormRegion.State)
							{
								case ObdelixInternalRegionState.ssHidden:
									ScreenPos.cy = SplitSpace;
									break;
								case ObdelixInternalRegionState.ssMinimized:
									ScreenPos.cy = HeaderSpace + SplitSpace;
									break;
							}
							ScreenPos.cy += margins.Top + margins.Bottom;
							AppWindow.ScreenPos.y += ScreenPos.cy * Convert.ToByte(!mainIsVisible);
							AppWindow.ScreenPos.cy -= ScreenPos.cy * Convert.ToByte(!mainIsVisible);
							break;
						case OBDELIXWindowLayout.Bottom	:
							ScreenPos.cy = UserHeight - SplitterMove.Y;
							if (mainIsVisible)
								fAppWindow.MainPos.cy += ScreenPos.cy;
							if (SplitterMove.Y != 0 && fObdelixControl.Injected)
								UserHeight = ScreenPos.cy;
							if (IsHeaderPresent()) ScreenPos.cy += HeaderSpace;
							if(ScreenPos.cy > fAppWindow.MainPos.cy - 10)
							{
								ScreenPos.cy = fAppWindow.MainPos.cy - 10;
								if(SplitterMove.Y != 0) UserHeight = ScreenPos.cy - HeaderSpace;
							}
							else if (ScreenPos.cy < MinSize)
							{
								ScreenPos.cy = MinSize;
								if(SplitterMove.Y != 0) UserHeight = ScreenPos.cy - HeaderSpace;
							}
							switch (fObdelixControl.FormRegion.State)
							{
								case ObdelixInternalRegionState.ssHidden:
									ScreenPos.cy = SplitSpace;
									break;
								case ObdelixInternalRegionState.ssMinimized:
									ScreenPos.cy = HeaderSpace + SplitSpace;
									break;
							}
							ScreenPos.cy += margins.Top + margins.Bottom;
							// A bottom pane sits against the bottom edge of the main rectangle.
							ScreenPos.y = fAppWindow.MainPos.y + fAppWindow.MainPos.cy - ScreenPos.cy;
							AppWindow.ScreenPos.cy -= ScreenPos.cy * Convert.ToByte(!mainIsVisible);
							break;
						default:
							break;
					}
				}
				// SWP_NOSIZE is added when the size already matches the window, so DoResize only
				// moves it. SWP_NOZORDER is added unless a Z-order position is supplied.
				int SameSize = 0;
				if ((ScreenPos.cx == Width) && (ScreenPos.cy == Height))
					SameSize = WindowsAPI.SWP_NOSIZE;
				if(PositionInZOrder != IntPtr.Zero)
					ScreenPos.flags = WindowsAPI.SWP_NOACTIVATE | SameSize;
				else
					ScreenPos.flags = WindowsAPI.SWP_NOZORDER | WindowsAPI.SWP_NOACTIVATE | SameSize;

				OffsetPanePosition();
				// While a form floats, the app window is placed after it in the Z-order. The XOR
				// flips the SWP_NOZORDER bit so that this placement can take effect.
				if((int)FloatingFormHandle > 0)
				{
					fAppWindow.ScreenPos.hwndInsertAfter = FloatingFormHandle;
					fAppWindow.ScreenPos.flags = fAppWindow.ScreenPos.flags ^ WindowsAPI.SWP_NOZORDER;
				}
			}
		}
		#endregion OBDELIXContainerControl: Helpers

		/// <summary>
		/// Marks the canvas dirty and drops the selection without resetting its state, since the
		/// parts are about to be rebuilt. fUpdating keeps hover hit-testing away from the
		/// half-built tree. A WM_PAINT is posted at the end, so drawing happens later.
		/// </summary>
		internal void RecreateParts(int AWidth, int AHeight)
		{
			CanvasChanged();
			fSelectedPart = null;
			fUpdating = true;
			try
			{
				fMainParts.Initialize();
				fMainParts.Bounds = new Rectangle(0, 0, AWidth, AHeight);
			}
			finally
			{
				fUpdating = false;
			}
			
			WindowsAPI.PostMessage(ObdelixHandle, WindowsAPI.WM_PAINT, IntPtr.Zero, IntPtr.Zero);
		}


		#region OBDELIXContainerControl: Event handlers


		/// <param name="synchronous">
		///		A value of True indicates the refresh is performed immediately (synchronous).
		///		A value of False indicates the refresh is performed on a separate UI thread without blocking the caller (asynchronous)
		/// </param>
		protected internal void Repaint(bool synchronous) 
		{
			// Synchronous sends WM_PAINT and waits for it; otherwise it is posted and the call
			// returns at once.
			if (synchronous)
				WindowsAPI.SendMessage(Handle, WindowsAPI.WM_PAINT, IntPtr.Zero, IntPtr.Zero);
			else
				WindowsAPI.PostMessage(Handle, WindowsAPI.WM_PAINT, IntPtr.Zero, IntPtr.Zero);
		}


		/// <summary>
		/// Hook for WM_SETCURSOR. Setting Handled on the arguments makes WndProc report the cursor
		/// as set.
		/// </summary>
		protected virtual void OnSetCursor(MouseEventArgs e)
		{
			
		}


		/// <summary>
		/// Raises the MouseMove event.
		/// If MouseButton.Left is pressed and the cursor is over the selected area
		/// then dragging occurs.
		/// </summary>
		/// <param name="e">
		///				A MouseEventArgs that contains the event data.
		/// </param>
		protected override void OnMouseMove(MouseEventArgs e) 
		{
			// With the left button down, the ruler gets window-relative cursor positions. Dragging
			// starts only after more than MaxDelayBeforeDrag moves: the counter goes from 0 to 6
			// over six events, and the seventh calls DoActionDraggingForm. OnMouseUp resets the
			// counter.
			base.OnMouseMove(e);
			Point Origin;
			if (e.Button == MouseButtons.Left)
			{
				if(fSplitterRuler != null)
				{
					Origin = GetMouseCursorPos();
					fSplitterRuler.DoMouseMove(e.Button, Origin);
				}
				Point MouseOffset = new Point(e.X - fDragMousePos.X, e.Y - fDragMousePos.Y);
				if (DelayBeforeDrag > MaxDelayBeforeDrag)
					DoActionDraggingForm(MouseOffset);
				else
					DelayBeforeDrag ++;
				return;
			}
			else if (e.Button == MouseButtons.None)
			{
				// Hover hit-testing runs inside an update pair, so selection changes are drawn by
				// a single posted repaint.
				if (!fUpdating && fMainParts != null)
				{
					BeginUpdate();
					Origin = GetMouseCursorPos();
					ObdelixPanePart ObdelixPart = fMainParts.FindPart(Origin);
					SelectedPart = ObdelixPart;
					if(ObdelixPart != null)
						ObdelixPart.DoMouseHover(ObdelixPart, 0x200, Origin);
					EndUpdate();
				}
			}
		}

		/// <summary>
		/// Raises the MouseLeave event.
		/// Disables the selection state in UI.
		/// </summary>
		/// <param name="e">
		///				An EventArgs that contains the event data.
		/// </param>
		protected override void OnMouseLeave(EventArgs e)
		{
			BeginUpdate();
			SelectedPart = null;
			EndUpdate();
			base.OnMouseLeave (e);

		}

		/// <summary>
		/// Raises the MouseDown event.
		/// Selects the pane part under the cursor.
		/// </summary>
		/// <param name="e">
		///				A MouseEventArgs that contains the event data.
		/// </param>
		protected override void OnMouseDown(MouseEventArgs e)
		{
			// The part under the cursor is selected and told about the press before the ruler gets
			// it. The press point is stored in client coordinates as the drag anchor for
			// OnMouseMove.
			base.OnMouseDown(e);
			if (e.Button == MouseButtons.Left)
			{
				BeginUpdate();
				Point Origin = GetMouseCursorPos();
				ObdelixPanePart ObdelixPart = fMainParts.FindPart(Origin);
				SelectedPart = ObdelixPart;
				if(ObdelixPart != null)
					ObdelixPart.DoMouseDown(ObdelixPart, (int)e.Button, Origin);
				EndUpdate();
				if(fSplitterRuler != null)
					fSplitterRuler.DoMouseDown(MouseButtons.None, Origin);

 				fDragMousePos.X = e.X;
				fDragMousePos.Y = e.Y;
			}
		}

		/// <summary>
		/// Raises the MouseDoubleClick event.
		/// Selects the pane part under the cursor.
		/// </summary>
		/// <param name="e">
		///				A MouseEventArgs that contains the event data.
		/// </param>
		protected override void OnMouseDoubleClick(MouseEventArgs e)
		{
			base.OnMouseDoubleClick(e);
			if (e.Button == MouseButtons.Left)
			{
				BeginUpdate();
				Point Origin= GetMouseCursorPos();
				ObdelixPanePart ObdelixPart = fMainParts.FindPart(Origin);
				SelectedPart = ObdelixPart;
				if(ObdelixPart != null)
				{
					// The part is put into the Down state before its double-click handler runs, so
					// the handler sees it pressed.
					ObdelixPart.State = OBDELIXDrawControlState.Down;
					ObdelixPart.DoMouseDblClick(ObdelixPart, 0, Origin);
				}
				EndUpdate();
			}
		}

		/// <summary>
		/// Raises the MouseUp event.
		/// Stops splitting and dragging.
		/// </summary>
		/// <param name="e">
		///				A MouseEventArgs that contains the event data.
		/// </param>
		protected override void OnMouseUp(MouseEventArgs e)
		{
			// Forwards the release to the part, then ends the splitter drag and disposes the
			// ruler. The drag delay is reset before any form drag is completed.
			base.OnMouseUp(e);
			if (e.Button == MouseButtons.Left)
			{
				BeginUpdate();
				Point Origin= GetMouseCursorPos();
				ObdelixPanePart ObdelixPart = fMainParts.FindPart(Origin);
				SelectedPart = ObdelixPart;
				if(ObdelixPart != null)
					ObdelixPart.DoMouseUp(ObdelixPart, 0, Origin);
				EndUpdate();
				if(fSplitterRuler != null)
				{
					fSplitterRuler.DoMouseUp(MouseButtons.None, Origin);
					fSplitterRuler.Dispose();
					fSplitterRuler = null;
				}
				DelayBeforeDrag = 0;
				DoActionStopDragging();
			}
		}

		/// <summary>
		/// Raises the Paint event.
		/// Paints UI
		/// </summary>
		/// <param name="e">
		///				A PaintEventArgs that contains the event data.
		///				Not used.
		/// </param>
		protected override void OnPaint(PaintEventArgs e)
		{
			// The paint arguments are ignored. The whole cached bitmap is copied through the
			// window DC at 0,0, and nothing is drawn before InitializeComponent has created the
			// app window.
			if (DesignMode) return;
			if (fAppWindow != null)
			{
				IntPtr targetDC = WindowsAPI.GetWindowDC(ObdelixHandle);
				PaintTo(targetDC, 0, 0);
				WindowsAPI.ReleaseDC(ObdelixHandle, targetDC);
			}
		}

		/// <summary>
		/// Raises the OnPaintBackground event.
		/// Paints UI
		/// </summary>
		/// <param name="pevent">
		///				A PaintEventArgs that contains the event data.
		/// </param>
		protected override void OnPaintBackground(PaintEventArgs pevent)
		{
			// Outside the designer no background is painted, because the bitmap covers the whole
			// window.
			if (DesignMode) base.OnPaintBackground (pevent);
		}

		#region IDropTarget Members

		/// <summary>
		/// OleDragEnter
		/// </summary>
		/// <param name="pDataObj"></param>
		/// <param name="grfKeyState"></param>
		/// <param name="pt"></param>
		/// <param name="pdwEffect"></param>
		/// <returns></returns>
		internal int OleDragEnter([In, MarshalAs(UnmanagedType.Interface)] object pDataObj, [In, MarshalAs(UnmanagedType.U4)] int grfKeyState, [In, MarshalAs(UnmanagedType.U8)] long pt, [In, Out] ref int pdwEffect)
		{

			// Keeps the data object for OleDragOver and returns 0, the COM success code.
			dropObject = pDataObj;

			return 0;

		}

		/// <summary>
		/// OleDragOver
		/// </summary>
		/// <param name="grfKeyState"></param>
		/// <param name="pt"></param>
		/// <param name="pdwEffect"></param>
		/// <returns></returns>
		internal int OleDragOver([In, MarshalAs(UnmanagedType.U4)] int grfKeyState, [In, MarshalAs(UnmanagedType.U8)] long pt, [In, Out] ref int pdwEffect)
		{
			// Sets the effect to 0, meaning no drop, and updates the drag target from the part
			// under the cursor.
			pdwEffect = 0;
			DragSelectedPart = fMainParts.FindPart(GetMouseCursorPos());
			ObdelixDragOverMinimizedParams dragOverParams;
			dragOverParams = new ObdelixDragOverMinimizedParams();
			
			if (dragOverFormHandle != IntPtr.Zero)
			{
				dragOverParams.KeyState = grfKeyState;
				// The packed point's high 16 bits become the first argument and its low 16 bits
				// the second.
				dragOverParams.pt = WindowsAPI.GetApiPoint((int)((pt & 0xFFFF0000) >> 16) , (int)(pt & 0xFFFF));
				// GetIUnknownForObject adds a COM reference to the data object, released here.
				dragOverParams.DataObject = Marshal.GetIUnknownForObject(dropObject);
				Marshal.Release(dragOverParams.DataObject);
			}
			return 0;
		}

		/// <summary>
		/// OleDragLeave
		/// </summary>
		/// <returns></returns>
		internal int OleDragLeave()
		{
			dropObject = null;
			return 0;
		}

		/// <summary>
		/// OleDrop
		/// </summary>
		/// <param name="pDataObj"></param>
		/// <param name="grfKeyState"></param>
		/// <param name="pt"></param>
		/// <param name="pdwEffect"></param>
		/// <returns></returns>
		internal int OleDrop([In, MarshalAs(UnmanagedType.Interface)] object pDataObj, [In, MarshalAs(UnmanagedType.U4)] int grfKeyState, [In, MarshalAs(UnmanagedType.U8)] long pt, [In, Out] ref int pdwEffect)
		{
			dropObject = null;

			return 0;

		}
		#endregion

		
		/// <summary>
		/// Marks the previous menu entry as default when the menu holds it, then extracts the
		/// previous form. Nothing happens when the owner is already the first item.
		/// </summary>
		protected internal void DoPreviousButtonClick()
		{
			if(Owner != null)
			{
				int Idx = fContainer.GetIndex(Owner.FormParam);
				if(Idx > 0)
				{
					if(ListControl.MenuItems.Count >= Idx)
						ListControl.MenuItems[Idx - 1].DefaultItem = true;
					Owner.ObdelixExtract(Idx- 1);
				}
			}
		}


		/// <summary>
		/// Marks the next menu entry as default only when the menu has an entry at that index.
		/// </summary>
		protected internal void DoNextButtonClick()
		{
			if(Owner != null)
			{
				int Idx = fContainer.GetIndex(Owner.FormParam);
				if(Idx < fContainer.Count)
				{
					if(ListControl.MenuItems.Count > Idx + 1 )
						ListControl.MenuItems[Idx + 1].DefaultItem = true;
					Owner.ObdelixExtract(Idx+  1);
				}
			}
		}

		protected internal void DoMenuButtonClick(System.Drawing.Rectangle bounds)
		{
			// The menu is rebuilt from the current items before it is shown, so it lists the forms
			// hosted at that moment. It opens at the right-bottom corner of the button in client
			// coordinates, aligned to the left.
			Point Origin = new Point(bounds.Bottom, bounds.Right);
			WindowsAPI.ClientToScreen(Handle, ref Origin);
			ListControl.UpdateItems(fContainer, Owner);
			ListControl.ShowAlign(this, new Point(bounds.Right + 1, bounds.Bottom), LeftRightAlignment.Left);
		}

		/// <summary>
		/// Posted rather than sent, so the receiver handles the close after this click returns. The
		/// owner's handle travels in wParam.
		/// </summary>
		protected internal void DoCloseButtonClick()
		{
			if (fObdelixControl != null)
			{
				AppWindowProperty App = fObdelixControl.fAppWindowProperty;
				WindowsAPI.PostMessage(App.ReceiverHandle, (int)SubclassMessages.msgObdelixCloseButtonClick, fObdelixControl.Handle, IntPtr.Zero);
			}
		}

		/// <summary>
		/// Host updates are locked, and the unlock is queued as a posted command to this window, so
		/// it runs after the state change. Normal goes to minimized. Minimized clears the floating
		/// form: a form other than the owner is asked to hide and released when it replies 0x4D;
		/// otherwise the owner is activated. A hidden region only gets the lock and unlock.
		/// </summary>
		protected internal void DoMinimizeButtonClick()
		{
			if (Owner != null)
			{
				WindowsAPI.LockWindowUpdate(HostHandle);
				SubclassMessages.msgObdelixCommand.PostMessage(ObdelixHandle, (IntPtr)GUI_NORECTSELECTION, IntPtr.Zero);
				switch (Owner.FormRegion.State)
				{
					case ObdelixInternalRegionState.ssNormal:
						Owner.SetFormRegionState(ObdelixInternalRegionState.ssMinimized);
						break;
					case ObdelixInternalRegionState.ssMinimized:
						IntPtr TempFloatingFormHandle = FloatingFormHandle;
						FloatingFormHandle = System.IntPtr.Zero;
						if ((TempFloatingFormHandle != IntPtr.Zero) && (TempFloatingFormHandle != Owner.Handle))
						{
							if ((int) WindowsAPI.SendMessage(TempFloatingFormHandle, (int)SubclassMessages.msgObdelixCommand, (IntPtr)AEX_DSP_HIDE, IntPtr.Zero) == 0x4d)
								Owner.ReleaseFloating();
						}
						else
						{
							Owner.Activate();
						}
						break;
				}
			}
		}

		/// <summary>
		/// Toggles between hidden and normal; a minimized region is left as it is. When hiding,
		/// focus moves to the host if it is visible, and the update lock is released even if the
		/// state change throws.
		/// </summary>
		protected internal void DoSplitterButtonClick()
		{
			if(fAppWindow != null)
				ObdelixLockWindowUpdate(fAppWindow.Parent);
			try
			{

			switch (fObdelixControl.FormRegion.State)
				{
					case ObdelixInternalRegionState.ssHidden:
						fObdelixControl.SetFormRegionState(ObdelixInternalRegionState.ssNormal);
						break;
					case ObdelixInternalRegionState.ssNormal:
						fObdelixControl.SetFormRegionState(ObdelixInternalRegionState.ssHidden);
						if(WindowsAPI.IsWindowVisible(HostHandle))
							WindowsAPI.SetFocus(HostHandle);
						break;
				}
			}
			finally
			{
				ObdelixLockWindowUpdate(IntPtr.Zero);
			}
		}

		/// <summary>
		/// Finds the form for the index, or uses the owner with Idx -1 when the index is outside
		/// the container. Asking for the form that already floats closes it. Otherwise the form
		/// floats if it replies 0x4D to msgSupportMinimize; if not, the pane hides and the form is
		/// extracted. The result tells whether a form is floating afterwards.
		/// </summary>
		protected internal bool DoShowFloating(int index)
		{
			IntPtr TempFloatingFormHandle = IntPtr.Zero;
			int Idx = -1;
			if (Owner != null)
			{
				Idx = index;
				OBDELIXContainerItem ContItem = GetPaneItem(Idx);
				if(ContItem != null)
 					TempFloatingFormHandle = ContItem.Param.FormHandle;
				else
				{
					TempFloatingFormHandle = Owner.Handle;
					Idx = -1;
				}
			}
			if(TempFloatingFormHandle == FloatingFormHandle)
				FloatingFormHandle = System.IntPtr.Zero; 
			else
			{
				if ((int)SubclassMessages.msgSupportMinimize.SendMessage(TempFloatingFormHandle, IntPtr.Zero, IntPtr.Zero) == 0x4d)
					FloatingFormHandle =  TempFloatingFormHandle;
				else
				{
					FloatingFormHandle=  IntPtr.Zero;
					Hide();
					if (Owner != null)
						Owner.ObdelixExtract(Idx);
				}
			}
			return FloatingFormHandle != IntPtr.Zero;
		}

		/// <summary>
		/// The drop effect stays None unless a target form is under the cursor. The underlying COM
		/// data object is reached by reading the non-public innerData field of the drag data and
		/// then of the object it returns.
		/// </summary>
		internal void DoDragOver(object  sender, DragEventArgs e)
		{
			e.Effect = DragDropEffects.None;
			DragSelectedPart = fMainParts.FindPart(GetMouseCursorPos());

			ObdelixDragOverMinimizedParams dragOverParams;
			dragOverParams = new ObdelixDragOverMinimizedParams();

			if (dragOverFormHandle != IntPtr.Zero)
			{
				dragOverParams.KeyState = e.KeyState;
				dragOverParams.pt = WindowsAPI.GetApiPoint(e.X , e.Y);
				object innerWrapper = e.Data.GetType().InvokeMember("innerData", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | 
					System.Reflection.BindingFlags.GetField, null, e.Data, null);							
				object innerData = innerWrapper.GetType().InvokeMember("innerData", System.Reflection.BindingFlags.Instance | 
					System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.GetField, null, innerWrapper, null);
				dragOverParams.DataObject = Marshal.GetIUnknownForObject(innerData);
				dragOverParams.Effect = (int)DragDropEffects.Move;
				e.Effect = DragDropEffects.Move;
				dragOverParams.Expand = false;
				IntPtr param;
				// The target is asked only when no form is floating. A 0x4D reply lets the target
				// choose the effect and ask for expansion, which floats the dragged-over item.
				if (FloatingFormHandle == IntPtr.Zero)
				{
					param = Marshal.AllocHGlobal(Marshal.SizeOf(dragOverParams));
					try
					{
						Marshal.StructureToPtr(dragOverParams, param, false);
						if (SubclassMessages.msgDragOverMinimized.SendMessage(dragOverFormHandle, IntPtr.Zero, param) == (IntPtr)0x4D)
						{
							dragOverParams = (ObdelixDragOverMinimizedParams)Marshal.PtrToStructure(param, typeof(ObdelixDragOverMinimizedParams));
							e.Effect = (DragDropEffects)dragOverParams.Effect;
							if(dragOverParams.Expand)
							{	
								SelectedPart = DragSelectedPart;
								DoShowFloating(SelectedPart.IndexOf()); 
								e.Effect = DragDropEffects.Move;
							}
						}
					}
					finally
					{
						Marshal.FreeHGlobal(param);
					}
				}
				// Releases the IUnknown reference taken above, in both the success path and the
				// no-reply path; the runtime wrapper belongs to the drag data.
				if (dragOverParams.DataObject != IntPtr.Zero)
					Marshal.Release(dragOverParams.DataObject);
			}
		}

		internal void DoDragDrop(object  sender, DragEventArgs e)
		{
			// A drop ends any floating form, which re-enables the host.
			FloatingFormHandle = IntPtr.Zero;
		}

		/// <summary>
		/// Checks the user library for SetLayeredWindowAttributes on every call and stops with a
		/// warning when it is missing. The first valid move creates a drag container for the form
		/// to drag. A minimized pane drags the form of the selected gallery item, or the owner's
		/// form when that index is outside the container. A normal pane drags the owner's form
		/// unless it is in client layout.
		/// </summary>
		internal void DoActionDraggingForm(Point  MouseOffset)
		{
			try
			{
				bool layeredWindows = false;
				IntPtr handle = WindowsAPI.LoadLibrary("User32");
				if (handle != IntPtr.Zero)
				{
					layeredWindows = WindowsAPI.GetProcAddress(handle, "SetLayeredWindowAttributes") != IntPtr.Zero;
					WindowsAPI.FreeLibrary(handle);
				}
				if (!layeredWindows)
				{
					Log.AddWarning("Extensions DragAndDrop not supported in this version Windows.");
					return;
				}

				if (dragContainer == null) 
				{
					IntPtr hContained = IntPtr.Zero;
					if (SelectedPart != null)
					{
						if (IsMinimizedState())
						{
							if (SelectedPart.EnableDrag)
							{
								if (SelectedPart is ObdelixPanePartGalleryItem)
								{
									int Idx = (SelectedPart as ObdelixPanePartGalleryItem).IndexOf();
									OBDELIXContainerItem ContItem = null;
									if(GetPaneItem(Idx, ref ContItem))
										hContained = ContItem.Param.FormHandle;
									else
									{
										hContained = FormHandle; 
									}
								}
							}
						}
						else
						{
							if((fObdelixControl != null) && SelectedPart.EnableDrag)
								if (!IsClientLayout())
									hContained = FormHandle;
						}
					}
					if(hContained != IntPtr.Zero) 
					{
						// Any floating form is released before dragging starts, so it does not
						// stay over the dragged form.
						if(Owner != null) 
							Owner.ReleaseFloating();
						if (dragContainer == null)
							dragContainer =  new ObdelixRegionDragContainer(this, hContained);
						
						dragContainer.MousePassing(MouseOffset);
					}
				}
				else
				{
					// Later moves go to the existing container only while it is visible.
					if (dragContainer.Visible)
						dragContainer.MousePassing(MouseOffset);
				}
			}
			catch(Exception ex)
			{
				// On failure the container is disposed before the exception is thrown again, so
				// the next move starts a new drag.
				if (dragContainer != null)
				{
					dragContainer.Dispose();
					dragContainer = null;
				}
				throw ex;
			}
		}

		/// <summary>
		/// Lets the container act on the final position, then disposes it even if that throws.
		/// </summary>
		internal void DoActionStopDragging()
		{
			if (dragContainer != null)
			{
				try
				{
					dragContainer.DoMouseSelect(null, null);
				}
				finally
				{
					dragContainer.Dispose();
					dragContainer = null;
				}
			}

		}


		/// <summary>
		/// The canvas is marked dirty before the font, theme index and skin are refreshed, so the
		/// next paint uses the new look. v2010 hosts and later also refresh the app window.
		/// Listeners are told last, after the background colour has been updated.
		/// </summary>
		internal virtual void DoThemeChanged()
		{
			CanvasChanged(); 
			ThemeRefresh ();
			Painter.ResetSkin();
			if (appVersion >= OBDELIXHostVersion.v2010 && fAppWindow != null)	fAppWindow.ObdelixRefresh();
			if(Visible)
				Invalidate(true);
			BackColor = Painter.WndColor.Background;
			if (fThemeChanged != null)
				fThemeChanged (this, new EventArgs());
		}		

		/// <summary>
		/// Converts the window's rectangle to its parent's client coordinates and compares it with
		/// ScreenPos; any difference forces a resize. checkIgnore forces one as well. The owner
		/// resizes after this window, and a floating form of a minimized pane is sent
		/// msgSetFloatingPos with a buffer that is freed after the synchronous send.
		/// </summary>
		internal virtual void DoResize(bool checkIgnore)
		{
			WindowsAPI.WINDOWPOS LayoutPos = new WindowsAPI.WINDOWPOS();
			WindowsAPI.RECT ContainerRect;
			WindowsAPI.GetWindowRect(ObdelixHandle, out ContainerRect);

			WindowsAPI.WINDOWINFO wndInf = new WindowsAPI.WINDOWINFO();
			WindowsAPI.GetWindowInfo(WindowsAPI.GetParent(ObdelixHandle), out wndInf);
				
			WindowsAPI.OffsetRect(ref ContainerRect, -wndInf.rcClient.Left, -wndInf.rcClient.Top);
			if((ContainerRect.Left != ScreenPos.x) ||
				(ContainerRect.Top != ScreenPos.y) ||
				(Width != ScreenPos.cx) ||
				(Height != ScreenPos.cy)) fNeedResize = true;


			if(checkIgnore || fNeedResize)
			{
				CanvasChanged();
				fNeedResize = false;
				WindowsAPI.SetWindowPosAndRestoreStyle(ObdelixHandle, PositionInZOrder, ScreenPos.x, ScreenPos.y, ScreenPos.cx, ScreenPos.cy, ScreenPos.flags);
				if (fObdelixControl != null)
				{
					fObdelixControl.DoResize();
					if (IsMinimizedState())
					{
						if ((int)FloatingFormHandle > 0)
						{
							IntPtr PosParam = Marshal.AllocHGlobal(Marshal.SizeOf(LayoutPos));
							Marshal.StructureToPtr(LayoutPos, PosParam, false);
							WindowsAPI.SendMessage(FloatingFormHandle, (int)SubclassMessages.msgSetFloatingPos, IntPtr.Zero, PosParam);
							Marshal.FreeHGlobal(PosParam);
						}
					}
				}
			}
		}

		/// <summary>
		/// Runs after a resize; the base UpdateAppScrollBar does nothing.
		/// </summary>
		internal virtual void DoAfterResize()
		{
			UpdateAppScrollBar();
		}

		/// <summary>
		/// The painter draws first and child parts afterwards, so children appear on top of the
		/// background.
		/// </summary>
		protected internal virtual void OnDraw(DrawContainerControlArgs e)
		{
			// It Paints The Background Of The  Control.
			Painter.DrawMainArea(e.Graphics, e.ClipBounds);
			e.DrawControls();
		}

		protected internal virtual void OnDrawHeader(DrawArgs e)
		{
			// Minimized panes use the painter's separate minimized header drawing.
			if (IsMinimizedState() )
				Painter.DrawHeaderMinimize(e.Graphics, e.Bounds, 1);
			else
				Painter.DrawHeader(e.Graphics, e.Bounds, 1);
			e.DrawControls();
		}

		protected internal virtual void OnDrawSplitter(DrawArgs e)
		{
			Painter.DrawSplitter(e.Graphics, e.Bounds);
			e.DrawControls();
		}

		protected internal virtual void OnDrawControl(DrawControlArgs e)
		{
			Painter.DrawPaneButton(e.Graphics, e.Bounds, e.ControlType, e.State, e.Alpha);
			e.DrawControls();

		}

		protected internal virtual void OnDrawIcon(DrawIconArgs e)
		{
			if (e.Image != null)
				 e.Graphics.DrawImage(e.Image, e.Bounds);
		}

		/// <summary>
		/// Gives the painter the real background under the text by sampling the cached bitmap one
		/// pixel inside the text bounds. When that point lies outside the bitmap, BackColor is used
		/// instead.
		/// </summary>
		protected internal virtual void OnDrawText(DrawTextArgs e)
		{
			Color BackgroundPane = BackColor;
			if (fPaneBitmap != null)
			{
				Rectangle Clip = new Rectangle(0, 0, fPaneBitmap.Width, fPaneBitmap.Height);
				if (Clip.Contains(e.Bounds.Left + 1, e.Bounds.Top + 1))
					BackgroundPane = fPaneBitmap.GetPixel(e.Bounds.Left + 1, e.Bounds.Top + 1);
			}
			Painter.DrawPaneText(e.Graphics, e.Bounds, e.Text, (OBDELIXDrawControlState)e.State , e.Font, e.ForeColor, BackgroundPane );
		}

		protected internal virtual void OnDrawContainerItem(DrawContainerItemArgs e)
		{
			Painter.DrawGalleryItem(e.Graphics, e.Bounds, e.Item, e.State, e.Alpha);
			e.DrawControls();

		}

		#endregion OBDELIXContainerControl: Event handlers

		#region OBDELIXContainerControl: Helper methods
		/// <summary>
		/// Determines whether close button is present in it control part.
		/// </summary>
		/// <returns><b>True</b> when close button is present in it control part.</returns>
		protected internal bool IsCloseButtonPresent()
		{
			// The owner decides whether a close button is shown; without an owner there is none.
			if (Owner != null)
				return Owner.CloseButtonOnHeader;
			return false;
		}
		/// <summary>
		/// Determines whether an icon is available for it control part.
		/// </summary>
		/// <returns><b>True</b> when an icon for it control part is available.</returns>
		internal bool IsIconPresent(int index)
		{
			// For an index inside the container, the item's icon decides. Otherwise the owner's
			// icon counts if it has a non-empty size and the owner is not in client layout.
			bool result = false;	
			if (fContainer != null && fContainer.Count > 0 && index >= 0 && index < fContainer.Count)
			{
				OBDELIXContainerItem Item = fContainer[index];
				result = Item.Icon != null;
			}
			else 
				if (Owner != null && Owner.IconImage != null)
					result = !Owner.Icon.Size.IsEmpty && !Owner.IsClientLayout;
			return result;
		}
		/// <summary>
		/// Determines whether minimize button is present in it control part.
		/// </summary>
		/// <returns><b>True</b> when minimize button is present in it control part.</returns>
		protected internal bool IsMinimizeButtonPresent()
		{
			// Minimized: shown when not in client layout and the owner may return to normal, or
			// when any item allows the normal state. Otherwise: shown when not in client layout
			// and the owner may be minimized.
			bool result = false;
			if(fObdelixControl != null)
			{
				OBDELIXWindowLayout FLayout = FormLayout;
				if(IsMinimizedState())
				{
					result = FLayout != OBDELIXWindowLayout.Client && fObdelixControl.IsRegionStateAllowed(ObdelixInternalRegionState.ssNormal);
					if (!result)
						if (fContainer != null) 
							if(fContainer.ExistAllowedRegionState((int)ObdelixInternalRegionState.ssNormal)) 
								result = true;
				}
				else
					result = FLayout != OBDELIXWindowLayout.Client && fObdelixControl.IsRegionStateAllowed(ObdelixInternalRegionState.ssMinimized);
			}
			return result;
		}

		/// <summary>
		/// Determines whether navigation is present for it container
		/// </summary>
		/// <returns><b>True</b> when navigation is present in it container.</returns>
		protected internal bool IsNavigationPresent()
		{
			// Navigation appears only with at least two items.
			if (fContainer != null)
				return fContainer.Count > 1;
			return false;
		}
		/// <summary>
		/// Determines whether scroll button is present for it scroll button
		/// </summary>
		/// <param name="next">Next element of it container</param>
		/// <returns><b>True</b> when scroll button is present in it scroll button.</returns>
		protected internal bool IsScrollButtonPresent(bool next)
		{
			// With three items and the owner at index 2 there is no next button but there is a
			// previous one.
			bool result = false;
			if (Owner != null && fContainer != null)
			{
				if (next)
					result = fContainer.GetIndex(Owner.FormParam) < fContainer.Count - 1;
				else
					result = fContainer.GetIndex(Owner.FormParam) > 0;
			}
			return result;
		}
		/// <summary>
		/// Determines whether a user resizable it control is enabled.
		/// </summary>
		/// <returns><b>True</b> when user resizable it control is enabled.</returns>
		internal bool EnableUserResize()
		{
			
			// Without an owner, resizing counts as enabled.
			if (fObdelixControl != null)
				return fObdelixControl.EnableSize;
			return true;
		}
		/// <summary>
		/// Determines whether to enable effect. (Reserved)
		/// </summary>
		/// <returns></returns>
		internal virtual bool EnableEffect()
		{
			return false;
		}

		/// <summary>
		/// Determines whether to enable separator. (Reserved)
		/// </summary>
		/// <returns></returns>
		internal virtual bool  EnableSeparator()
		{
			return false;
		}

		internal virtual bool EnableUpdateUIState()
		{
			return true;
		}
		/// <summary>
		/// Indicates whether it item in container is active.
		/// </summary>
		/// <param name="index"></param>
		/// <returns></returns>
		internal bool IsActiveIndex(int index)
		{
			// Nothing floating gives -1, which matches no index.
			int Idx = -1;
			if(FloatingFormHandle != IntPtr.Zero)
				Idx = fContainer.GetIndex(FloatingFormHandle);
			return Idx >= 0 && Idx == index;
		}
		/// <summary>
		/// Indicates whether it item in container is active.
		/// </summary>
		/// <param name="item"></param>
		/// <returns></returns>
		internal bool IsActiveItem(OBDELIXContainerItem item)
		{
			if(item != null && FloatingFormHandle != IntPtr.Zero)
				return item.Param.FormHandle == FloatingFormHandle;
			return false;
		}
		/// <summary>
		/// Whether it container is minimized 
		/// </summary>
		/// <returns></returns>
		internal bool IsMinimizedState()
		{
			if(Owner != null)
				return Owner.FormRegion.State == ObdelixInternalRegionState.ssMinimized;
			return false;
		}
		/// <summary>
		/// Whether it container is hidden 
		/// </summary>
		/// <returns></returns>
		internal bool IsHiddenState()
		{
			if(Owner != null)
				return Owner.FormRegion.State == ObdelixInternalRegionState.ssHidden;
			return false;
		}
		/// <summary>
		/// Whether it container is normal
		/// </summary>
		/// <returns></returns>
		internal bool IsNormalState()
		{
			if(Owner != null)
				return Owner.FormRegion.State == ObdelixInternalRegionState.ssNormal;
			return false;
		}
		/// <summary>
		/// Whether it item is highlight 
		/// </summary>
		/// <param name="index"></param>
		/// <returns></returns>
		internal bool IsItemHighlight(int index)
		{
			// Needs the highlight flag set and the highlighted form's index equal to the given
			// index. With an empty container the index is not looked up and stays 0.
			bool result = false;
			if (fHighlightController != null)
			{
				int Idx = 0;
				if (fContainer.Count > 0)
				    Idx = fContainer.GetIndex(fHighlightController.FormHandle);
			    result = Idx >= 0 && Idx == index && fHighlighted;
			}
			return result;
		}
		/// <summary>
		/// Whether it item is highlight
		/// </summary>
		/// <param name="item"></param>
		/// <returns></returns>
		internal bool IsItemHighlight(OBDELIXContainerItem item)
		{
			if(item != null && fHighlightController != null )
				return item.Param.FormHandle == fHighlightController.FormHandle && fHighlighted;
			return false;
		}
		/// <summary>
		/// Whether it container splitter is highlight
		/// </summary>
		/// <returns></returns>
		internal bool IsSplitterHighlight()
		{
			// Only a hidden region shows its splitter highlighted.
			if(IsHiddenState())
				return fHighlighted;
			return false;
		}
		/// <summary>
		/// Whether it container header is highlight
		/// </summary>
		/// <returns></returns>
		internal bool IsHeaderHighlight()
		{
			// Only a normal region shows a header highlight. When the owner form itself is
			// highlighted and the highlight controller has stopped, the highlight is not shown
			// while the owner has focus.
			bool result = false;
			if(IsNormalState())
				if(fHighlightController != null)
				{
					if(fHighlightController.FormHandle != Owner.ObdelixHandle)
						result = fHighlighted;
					else
					{
						if(fHighlightController.IsStopped)
							result = fHighlighted && !Owner.InstanceFocused;
						else
							result = fHighlighted;
					}
				}
			return result;
		}
		
		/// <summary>
		/// Whether it container is docked layout
		/// </summary>
		/// <returns></returns>
		internal bool IsDockLayout()
		{
			// Decided by the item type passed to Initialize, not by the owner's layout.
			return this.ItemType == ItemTypeDockablePane;
		}
		/// <summary>
		///  Whether it container is minimized in docked layout
		/// </summary>
		/// <returns></returns>
		internal bool IsDockMinimizedState()
		{
			if(fObdelixControl != null)
				return IsDockLayout() && fObdelixControl.FormRegion.State == ObdelixInternalRegionState.ssMinimized; 
			return false;
		}
		/// <summary>
		/// Whether it container is client layout
		/// </summary>
		/// <returns></returns>
		protected internal bool IsClientLayout()
		{
			if(fObdelixControl != null)
				return fObdelixControl.IsClientLayout;
			return false;
		}
		/// <summary>
		/// Whether it container is inspector 
		/// </summary>
		/// <returns></returns>
		internal bool IsInspectorForm()
		{
			return fIsInspector;
		}
		/// <summary>
		/// Whether it container header is present
		/// </summary>
		/// <returns></returns>
		protected internal bool IsHeaderPresent()
		{
			// Shown once the item count reaches the owner's minimum. It reads the owner directly,
			// so the owner must be set.
			if (fContainer != null)
			{
				return fContainer.Count >= fObdelixControl.MinFormOnContainerWhenShowHeader;
			}
			return false;
		}
		/// <summary>
		/// Whether it container splitter is present
		/// </summary>
		/// <returns></returns>
		protected internal bool IsSplitterPresent()
		{
			if(fObdelixControl != null)
				return fObdelixControl.IsSplitterVisible();
			return true;
		}
		/// <summary>
		/// Whether it container splitter button is present
		/// </summary>
		/// <returns></returns>
		protected internal bool IsSplitButtonPresent()
		{
			if (fObdelixControl != null)
				return fObdelixControl.SplitButtonVisible;
			return false;
		}

		/// <summary>
		/// Whether it container has the redesign support to docked layout
		/// </summary>
		/// <param name="version"></param>
		/// <returns></returns>
		internal bool IsRedesignSupport(int version)
		{
			if (fObdelixControl != null)
				return fObdelixControl.IsRedesignSupport(version);
			return true;
		}
		/// <summary>
		///  Because we added a form, we also add to its corresponding named container.
		/// </summary>
		internal void SetItemsList()
		{
			// Forces the next DoResize to apply and rebuilds the parts for the current ScreenPos
			// size.
			NeedResize();
			RecreateParts(ScreenPos.cx, ScreenPos.cy);
		}
		/// <summary>
		/// Set it container  cursor
		/// </summary>
		/// <param name="ACursor"></param>
		internal void SetMouseCursor(Cursor ACursor)
		{
			// The cursor is set only when the pane is not minimized and the owner's EnableSize is
			// false.
			if(!IsMinimizedState() && !EnableUserResize())
				Cursor = ACursor;
		}
		/// <summary>
		/// Set it container splitter position
		/// </summary>
		/// <param name="X"></param>
		/// <param name="Y"></param>
		internal void SetSplitterMove(int X, int Y)
		{
			fSplitterMove.X = X;
			fSplitterMove.Y = Y;
		}
		
		/// <summary>
		/// Get it container user size
		/// </summary>
		/// <param name="ASize"></param>
		internal void GetUserSize(ref int ASize)
		{
			// Left and right variants give the user width, top and bottom the user height, client
			// 0. Any other layout leaves ASize as passed.
			switch (FormLayout)
			{
				case OBDELIXWindowLayout.Left	:
				case OBDELIXWindowLayout.DockLeft	:
					ASize = UserWidth;
					break;
				case OBDELIXWindowLayout.Right	:
				case OBDELIXWindowLayout.DockRight	:
					ASize = UserWidth;
					break;
				case OBDELIXWindowLayout.Top	:
				case OBDELIXWindowLayout.DockTop	:
					ASize = UserHeight;
					break;
				case OBDELIXWindowLayout.Bottom:
				case OBDELIXWindowLayout.DockBottom:
					ASize = UserHeight;
					break;
				case OBDELIXWindowLayout.Client:
					ASize = 0;
					break;
			}
		}
		/// <summary>
		/// Get item object in it
		/// </summary>
		/// <param name="index"></param>
		/// <param name="containerForm"></param>
		/// <returns></returns>
		internal bool GetPaneItem(int index, ref OBDELIXContainerItem containerForm)
		{
			// Bad indexes leave containerForm as passed, and the result only tells whether it is
			// non-null, so callers must pass null to get a true answer.
			if (fContainer != null)
				if (index >= 0 )
					if(fContainer.Count > 0 && index < fContainer.Count)
						containerForm = fContainer[index];
			return containerForm != null;
		}
		/// <summary>
		/// Get item object in it 
		/// </summary>
		/// <param name="index"></param>
		/// <returns></returns>
		internal OBDELIXContainerItem GetPaneItem(int index)
		{
			// Returns null for an empty container or an index outside 0..Count-1.
			if (fContainer != null)
				if (fContainer.Count > 0 )
					if(index >= 0 && index < fContainer.Count)
						return fContainer[index];
			return null;
		}
		/// <summary>
		/// Get the item size in it
		/// </summary>
		/// <param name="index"></param>
		/// <returns></returns>
		internal Size GetItemTextSize(int index)
		{
			// Measures an item's caption, or the task caption when the index is outside the
			// container, using this control's font.
			Size result;
			Graphics g = CreateGraphics();
			try
			{
				OBDELIXContainerItem Item = null;
				if(GetPaneItem(index, ref Item))
				{
					WindowsAPI.TextExtent(Item.Param.Caption, g, Font, out result);
					
				}
				else
					WindowsAPI.TextExtent(TaskCaption, g, Font, out result);
			}
			finally
			{
				g.Dispose();
			}
			return result;
		}
		/// <summary>
		/// Get Mouse position
		/// </summary>
		/// <returns></returns>
		internal Point GetMouseCursorPos()
		{
			// Returns the cursor position relative to the window's outer rectangle, not its client
			// area. This matches the bitmap being drawn through the window DC at 0,0.
			WindowsAPI.POINT pt;
			WindowsAPI.GetCursorPos(out pt);
			WindowsAPI.RECT rect;
			WindowsAPI.GetWindowRect(Handle, out rect);

			pt.X -=  rect.Left;
			pt.Y -= rect.Top;
			return new Point(pt.X, pt.Y);
		}

		/// <summary>
		/// Get the tick for each splitter move
		/// </summary>
		/// <returns></returns>
		internal virtual ObdelixSplitMotion GetSplitMotion()
		{
			return appVersion >= OBDELIXHostVersion.v2013? ObdelixSplitMotion.frame: ObdelixSplitMotion.traverse;
		}
		/// <summary>
		/// Get the clip area
		/// </summary>
		/// <returns></returns>
		internal Rectangle GetClipRect()
		{
			// Asks the app window for its position synchronously and returns an empty rectangle
			// unless it replies 0x4D. The buffer is freed either way.
			Rectangle result = new Rectangle(0, 0, 0, 0);
			if(fAppWindow != null)
			{
				IntPtr wndParam = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WindowsAPI.WINDOWPOS)));
				int r = (int)WindowsAPI.SendMessage(fAppWindow.Handle, (int)SubclassMessages.msgGetAppWindowPos, IntPtr.Zero, wndParam);
				if(r == 0x4D)
				{
					WindowsAPI.WINDOWPOS wPos = (WindowsAPI.WINDOWPOS)Marshal.PtrToStructure(wndParam, typeof(WindowsAPI.WINDOWPOS));
					result.X = wPos.x;
					result.Y = wPos.y;
					result.Width = wPos.cx;
					result.Height = wPos.cy;
				}
				Marshal.FreeHGlobal(wndParam);
			}
			return result;
		}
		/// <summary>
		/// Get the rect height
		/// </summary>
		/// <param name="R"></param>
		/// <returns></returns>
		internal int GetRectHeight(WindowsAPI.RECT R)
		{
			return R.Bottom - R.Top;
		}
		/// <summary>
		/// Get the rect width
		/// </summary>
		/// <param name="R"></param>
		/// <returns></returns>
		internal int GetRectWidth(WindowsAPI.RECT R)
		{
			return R.Right - R.Left;
		}
		/// <summary>
		/// Get it container min minimize button size
		/// </summary>
		/// <param name="kind"></param>
		/// <param name="AWidth"></param>
		/// <param name="AHeight"></param>
		internal virtual void GetButtonSize(OBDELIXDrawControlType kind, ref int AWidth, ref int AHeight)
		{
			// Only the minimize button is sized here; the new style sets only the width. Docked
			// panes get a width of round(26*DPIratio)-2, 24 at a ratio of 1 and 37 at 1.5. In the
			// older style a minimized pane uses the header height minus 4 for both sides before
			// the dock width override.
			int ItemHeight;
			switch (kind)
			{				
				case OBDELIXDrawControlType.Minimize:
					if(newDesign)
					{
						if (IsDockLayout())
							AWidth = (int)Math.Round(26*DPIratio) - 2;
						else
							AWidth = HeaderHeight - 2;
					}
					else
					{
					ItemHeight = HeaderHeight ;
					if(IsMinimizedState() )
					{
						AWidth = ItemHeight - 4;
						AHeight = ItemHeight - 4;
						}
					if (IsDockLayout())
							AWidth = (int)Math.Round(26*DPIratio) - 2;
					}
					break;
			}
		}

		/// <summary>
		/// Update it container
		/// </summary>
		internal void BeginUpdate()
		{
			// Calls nest. Only the outermost EndUpdate can trigger a repaint.
			fUpdateCount++;
		}
		/// <summary>
		/// Update it container completed
		/// </summary>
		internal void EndUpdate()
		{
			// Begin, Begin, End leaves the count at 1 with no repaint; the next End reaches 0 and
			// posts WM_PAINT if the canvas is dirty. An unbalanced End is clamped back to 0.
			fUpdateCount--;
			if (fUpdateCount <= 0)
			{
				fUpdateCount = 0;
				if (fCanvasChanged)
				{
					WindowsAPI.PostMessage(Handle, WindowsAPI.WM_PAINT, IntPtr.Zero, IntPtr.Zero);
				}
			}
		}

		internal void CanvasChanged()
		{
			// Only marks the cached bitmap as stale; the repaint comes from a later paint message
			// or EndUpdate.
			fCanvasChanged = true;
		}
		/// <summary>
		/// Rebuild it content structure
		/// </summary>
		internal void NeedResize()
		{
				// Consumed by the next DoResize, which then applies ScreenPos even without
				// checkIgnore.
				fNeedResize = true;
		}

		internal bool ConnectController()
		{
			return false;
		}

		internal void DisconnectController()
		{
		}

		internal void SwapController(IntPtr swapHandle, IntPtr oper, IntPtr param)
		{
		}

		/// <summary>
		/// Starts highlighting the form described by the blinking parameters
		/// </summary>
		/// <param name="blinkParamPtr"></param>
		/// <returns></returns>
		internal bool HighlightRequest(IntPtr blinkParamPtr)
		{
			// The parameters are read from caller-owned memory that is not freed here. A request
			// whose layout differs from this pane's is refused. Otherwise it is accepted even
			// without a highlight controller. The start index moves to the form's item, and the
			// StartIndex setter ignores -1 for a form outside the container.
			bool result = false;
			ObdelixBlinkingParam blinkParam = (ObdelixBlinkingParam)Marshal.PtrToStructure(blinkParamPtr, typeof(ObdelixBlinkingParam));
			if (blinkParam.Layout == FormLayout)
			{
				result = true;
				if (fHighlightController != null)
				{
					int Idx = -1;
					if (fContainer.Count > 0)
						Idx = fContainer.GetIndex(blinkParam.FormHandle);
					if (StartIndex != Idx)
						StartIndex = Idx;
					fHighlightController.Initialize(blinkParam);
				}
			}
			return result;
		}

		internal void ResetHighlight(IntPtr HLFormHandle)
		{
			// Acts only when the controller is highlighting that form; clearing Highlighted
			// repaints the pane.
			if (fHighlightController != null && fHighlightController.FormHandle == HLFormHandle)
			{
				fHighlightController.FormHandle = HLFormHandle;
				Highlighted = false;
			}
		}

		/// <summary>
		/// With sendRequest, the work is posted to the app window with the layout and refresh kind
		/// OR-ed into wParam and the form in lParam. Otherwise the cached item is dropped first.
		/// Picture and caption changes refresh the items, lay out the parts again under fUpdating
		/// and repaint at once. A highlight reset clears that form's highlight, and other kinds do
		/// nothing.
		/// </summary>
		internal void ContainerRefresh(ObdelixRefreshKind rfKind, bool sendRequest, IntPtr formHandle)
		{
			if (fAppWindow != null)
			{
				if (sendRequest)
					SubclassMessages.msgContainerRefresh.PostMessage(fAppWindow.Handle, (IntPtr)((int)FormLayout | (int)rfKind), formHandle);
				else
				{
					ThisItem = null;
					switch (rfKind)
					{
						case ObdelixRefreshKind.Picture:
						case ObdelixRefreshKind.Caption:
							if (fContainer != null)
								fContainer.Refresh(rfKind, formHandle);
							if (fMainParts != null)
							{
								fUpdating = true;
								try
								{
									fMainParts.Bounds = fMainParts.Bounds;
								}
								finally
								{
									fUpdating = false;
								}
								CanvasChanged();
								Graphics g = CreateGraphics();
								OnPaint(new PaintEventArgs(g, ClientRectangle));
								g.Dispose();
							}
							break;
						case ObdelixRefreshKind.HighlightReset:
							ResetHighlight(formHandle);
							break;
					}
				}
			}
		}
	#endregion Container Control: Helper methods
	}
}
