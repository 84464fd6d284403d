/*
 * Adapts a generic container control to a host window, choosing colours, painters, paddings,
 * header heights and z-order from the host version, item type, window layout and inspector flag.
 * Initialize and DoThemeChanged fill the shared state: backColor, fIsInspector and, from v2013 on,
 * the new-design flag. The Padding getter calls GetExistingLayouts, which either compares window
 * rectangles or queries the host's window procedure, to find which sides border other panes, and
 * shrinks or widens margins on those sides. UpdateAppScrollBar moves the host's own scroll bar
 * windows. The paint overrides draw a cached pane bitmap over the back colour. Two small forms at
 * the end give an unowned, taskbar-free window and a translucent overlay that is positioned
 * relative to a drag container.
 */
#pragma warning disable 1591

using System;
using System.Drawing;
using System.Windows.Forms;

namespace ObroVik.Extensions
{
	[System.Runtime.InteropServices.ComVisible(false)]
	public class OBDELIXContainerControlOL : OBDELIXContainerControl
	{
		#region .ctors
		/// <summary>
		/// Standard Win32 index for GetWindowLong that returns the address of a window's procedure;
		/// GetExistingLayouts uses it to call the host's procedure directly.
		/// </summary>
		private const int GWL_WNDPROC = -4;
		/// <summary>
		/// Colour returned by BackColor at run time; only Initialize and DoThemeChanged change it.
		/// </summary>
		private Color backColor = SystemColors.Control;
		/// <summary>
		/// True when Initialize received the reading-pane item type.
		/// </summary>
		private bool fIsReadingPaneLayout = false;

		public OBDELIXContainerControlOL() : base()
		{
		}

		public OBDELIXContainerControlOL(OBDELIXForm owner)
			: base(owner)
		{			
		}
		#endregion		

		#region Initialize
		/// <summary>
		/// Calls the base first so that AppVersion, Owner and Painter are ready before they are
		/// read here. newDesign is only ever switched on here, from v2013 upward, and otherwise
		/// keeps the base value. On v2013 the colour becomes white unless the control is an
		/// inspector, is in a dock layout or has item type 3; those cases keep the painter's
		/// background.
		/// </summary>
		internal override void Initialize(int ItemType, IntPtr AHostHandle)
		{
			base.Initialize(ItemType, AHostHandle);
			fIsReadingPaneLayout = ItemType == (int)ObdelixItemType.OlReadingPane;
			if (AppVersion >= OBDELIXHostVersion.v2013)
				newDesign = true;
			fIsInspector = false;
			if (Owner != null)
				fIsInspector = Owner.IsInspector();
			backColor = Painter.WndColor.Background;
			if (AppVersion == OBDELIXHostVersion.v2013)
			{
				if (fIsInspector || this.IsDockLayout() || ItemType == 3)
				{
				}
				else
					backColor = Color.White;
			}
		}

		/// <summary>
		/// Repeats the colour choice of Initialize after a theme change, so a new painter
		/// background is picked up. It reuses fIsInspector as Initialize set it.
		/// </summary>
		internal override void DoThemeChanged()
		{
			base.DoThemeChanged();
			backColor = Painter.WndColor.Background;
			if (AppVersion == OBDELIXHostVersion.v2013)
			{
				if (fIsInspector || this.IsDockLayout() || this.ItemType == 3)
				{
				}
				else
					backColor = Color.White;
			}
		}
		#endregion

		#region Properties BackColor
		/// <summary>
		/// Outside the designer the getter ignores the base value and returns backColor. A value
		/// assigned through the setter reaches only base.BackColor, so at run time it is not what
		/// this getter reports.
		/// </summary>
		public override Color BackColor
		{
			get
			{
				if (!this.DesignMode)
					return backColor;
				else
					return base.BackColor;
			}
			set
			{
				base.BackColor = value;
			}
		}
		#endregion

		#region CreatePainter		
		/// <summary>
		/// Maps the integer host version to a painter: v2016 and later use the 2016 painter,
		/// exactly v2013 uses the 2013 painter, and every other version, including v2010 and v2007,
		/// uses the plain one.
		/// </summary>
		internal override SkinPainter CreatePainter(int hostVersion)
		{
			if (hostVersion >= (int)OBDELIXHostVersion.v2016)
				return new SkinPainterOL2016(this);
			else
				if (hostVersion == (int)OBDELIXHostVersion.v2013)
					return new SkinPainterOL2013(this);
				else
					return new SkinPainterOL(this);
		}
		#endregion

		#region Properties Padding
		/// <summary>
		/// Empty override, so nothing is offset here in place of the base implementation.
		/// </summary>
		internal override void OffsetPanePosition()
		{
		}

		public override System.Windows.Forms.Padding Padding
		{
			get
			{
				// Starts from the base padding. Any version, item or layout that no branch below
				// matches, including Display, returns it unchanged. Without an Owner the base
				// value is returned at once.
				Padding result = base.Padding;
				if (Owner == null)
					return result;
				OBDELIXWindowLayout layoutOL = FormLayout;
				ObdelixItemType itemTypeOL = FormItemType;
				// Neighbour bits are queried only in the new design. With the old design exist is
				// 0, so every exist_bounds side is 1.
				int exist = NewDesign ? GetExistingLayouts() : 0;
				// Padding takes left, top, right, bottom, so bit 1 maps to Left, bit 4 to Top, bit
				// 2 to Right and bit 8 to Bottom. A side is 1 when its bit is clear and 0 when
				// set. For example, exist = 5 gives Left 0, Top 0, Right 1, Bottom 1.
				Padding exist_bounds = new Padding(Convert.ToByte((exist & 1) == 0), Convert.ToByte((exist & 4) == 0), Convert.ToByte((exist & 2) == 0), Convert.ToByte((exist & 8) == 0));

				switch (AppVersion)
				{
					case OBDELIXHostVersion.v2007:
						if (fIsInspector)
						{		
							switch (layoutOL)
							{
								case OBDELIXWindowLayout.Left:
									result = new System.Windows.Forms.Padding(5, 6, 0, 7);
								break;
								case OBDELIXWindowLayout.Right:
									result = new System.Windows.Forms.Padding(0, 6, 5, 7);
									break;
								case OBDELIXWindowLayout.Top:
									result = new System.Windows.Forms.Padding(5, 6, 5, 0);
									break;
								case OBDELIXWindowLayout.Bottom:
									result = new System.Windows.Forms.Padding(5, 0, 5, 7);
									break;
								case OBDELIXWindowLayout.Client:
									// In the Client layout the bottom margin depends on
									// IsClientLayout: it is 0 when that returns true and 7
									// otherwise.
									if (IsClientLayout())
										result = new System.Windows.Forms.Padding(5, 6, 5, 0);
									else
										result = new System.Windows.Forms.Padding(5, 6, 5, 7);
									break;
								case OBDELIXWindowLayout.Display:
									break;
							}
						}
						else
							if (itemTypeOL == ObdelixItemType.OfficeTaskPane)
							{
								switch (layoutOL)
								{
									case OBDELIXWindowLayout.DockLeft:
										result = new System.Windows.Forms.Padding(3, 3, 1, 3);
										break;
									case OBDELIXWindowLayout.DockRight:
										result = new System.Windows.Forms.Padding(1, 3, 3, 3);
										break;
									case OBDELIXWindowLayout.DockTop:
										result = new System.Windows.Forms.Padding(3, 3, 3, 1);
										break;
									case OBDELIXWindowLayout.DockBottom:
										result = new System.Windows.Forms.Padding(3, 1, 3, 3);
										break;
								}
							}
						break;
					case OBDELIXHostVersion.v2010:
						if (fIsInspector)
						{
							switch (layoutOL)
							{
								case OBDELIXWindowLayout.Left:
									result = new System.Windows.Forms.Padding(5, 6, 0, 7);
									break;
								case OBDELIXWindowLayout.Right:
									result = new System.Windows.Forms.Padding(0, 6, 5, 7);
									break;
								case OBDELIXWindowLayout.Top:
									result = new System.Windows.Forms.Padding(5, 6, 5, 0);
									break;
								case OBDELIXWindowLayout.Bottom:
									result = new System.Windows.Forms.Padding(5, 0, 5, 7);
									break;
								case OBDELIXWindowLayout.Client:
									if (IsClientLayout())
										result = new System.Windows.Forms.Padding(5, 6, 5, 0);
									else
										result = new System.Windows.Forms.Padding(5, 6, 5, 7);
									break;
								case OBDELIXWindowLayout.Display:
									break;
							}
						}
						else
							if (itemTypeOL == ObdelixItemType.OfficeTaskPane)
							{
								// New-design task panes use 4 pixels on each side, plus a fifth
								// pixel at the bottom in every dock position except DockTop.
								if (NewDesign)
								{
									switch (layoutOL)
									{
										case OBDELIXWindowLayout.DockLeft:
											result = new Padding(4, 4, 4, 5);
											break;
										case OBDELIXWindowLayout.DockRight:
											result = new Padding(4, 4, 4, 5);
											break;
										case OBDELIXWindowLayout.DockTop:
											result = new Padding(4, 4, 4, 4);
											break;
										case OBDELIXWindowLayout.DockBottom:
											result = new Padding(4, 4, 4, 5);
											break;
									}
								}
								else
								{
									switch (layoutOL)
									{
										case OBDELIXWindowLayout.DockLeft:
											result = new System.Windows.Forms.Padding(3, 3, 0, 6);
											break;
										case OBDELIXWindowLayout.DockRight:
											result = new System.Windows.Forms.Padding(0, 3, 3, 6);
											break;
										case OBDELIXWindowLayout.DockTop:
											result = new System.Windows.Forms.Padding(3, 3, 3, 0);
											break;
										case OBDELIXWindowLayout.DockBottom:
											result = new System.Windows.Forms.Padding(3, 0, 3, 6);
											break;
									}

								}
							}
							else
								if (itemTypeOL == ObdelixItemType.OlNavigationPane)
								{
									if (NewDesign)
										result = new System.Windows.Forms.Padding(4, 0, 0, 5);
									else
										result = new System.Windows.Forms.Padding(4, 0, 0, 6);
								}
								else
									if (itemTypeOL == ObdelixItemType.OlTodoBar)
									{
										if (NewDesign)
										{
											result = new Padding(0, 0, 0, 0);
										}
										else
											result = new Padding(0, 0, 0, 1);
									}
									else
										if (itemTypeOL == ObdelixItemType.OlReadingPane)
										{
											// The reading pane uses 6 pixels on a side with no
											// neighbour and 2 pixels where GetExistingLayouts
											// reported one. For example, a Left layout with exist
											// = 8 gives (6, 6, 0, 2). With the old design the base
											// padding is kept.
											if (NewDesign)
											{
												switch (layoutOL)
												{
													case OBDELIXWindowLayout.Left:
														result = new Padding(6, exist_bounds.Top == 1 ? 6 : 2, 0, exist_bounds.Bottom == 1 ? 6 : 2);
														break;
													case OBDELIXWindowLayout.Right:
														result = new Padding(0, exist_bounds.Top == 1 ? 6 : 2, 6, exist_bounds.Bottom == 1 ? 6 : 2);
														break;
													case OBDELIXWindowLayout.Top:
														result = new Padding(exist_bounds.Left == 1 ? 6 : 2, 6, exist_bounds.Right == 1 ? 6 : 2, 0);
														break;
													case OBDELIXWindowLayout.Bottom:
														result = new Padding(exist_bounds.Left == 1 ? 6 : 2, 0, exist_bounds.Right == 1 ? 6 : 2, 6);
														break;
													case OBDELIXWindowLayout.Client:
														result = new Padding(exist_bounds.Left == 1 ? 6 : 2, exist_bounds.Top == 1 ? 6 : 2, exist_bounds.Right == 1 ? 6 : 2, exist_bounds.Bottom == 1 ? 6 : 2);
														break;
													case OBDELIXWindowLayout.Display:
														break;
												}
											}
										}
										else
											if (NewDesign)
											{
												switch (layoutOL)
												{
													case OBDELIXWindowLayout.Left:
														result = new System.Windows.Forms.Padding(-1 * exist_bounds.Left, 0, 0, -1);
														break;
													case OBDELIXWindowLayout.Right:
														result = new System.Windows.Forms.Padding(0, 0, -1, -1);
														break;
													case OBDELIXWindowLayout.Top:
														result = new System.Windows.Forms.Padding(-1 * exist_bounds.Left, 0, -1 * exist_bounds.Right, 0);
														break;
													case OBDELIXWindowLayout.Bottom:
														result = new System.Windows.Forms.Padding(-1 * exist_bounds.Left, 0, -1 * exist_bounds.Right, -1);
														break;
													case OBDELIXWindowLayout.Display:
														break;
												}
											}
						break;
					case OBDELIXHostVersion.v2013:
						{
							if (fIsInspector)
							{
								switch (layoutOL)
								{
									case OBDELIXWindowLayout.Left:
										result = new System.Windows.Forms.Padding(5, 6, 0, 7);
										break;
									case OBDELIXWindowLayout.Right:
										result = new System.Windows.Forms.Padding(0, 6, 5, 7);
										break;
									case OBDELIXWindowLayout.Top:
										result = new System.Windows.Forms.Padding(5, 6, 5, 0);
										break;
									case OBDELIXWindowLayout.Bottom:
										result = new System.Windows.Forms.Padding(5, 0, 5, 7);
										break;
									case OBDELIXWindowLayout.Client:
										result = IsClientLayout() ? new System.Windows.Forms.Padding(5, 6, 5, 0) : new System.Windows.Forms.Padding(5, 6, 5, 7);
										break;
									case OBDELIXWindowLayout.Display:
										break;
								}
							}
							else
							{
								// From v2013, items are chosen by item type; the defaults below
								// match those of v2016 except for the navigation pane's top
								// margin.
								switch (itemTypeOL)
								{
									case ObdelixItemType.OfficeTaskPane:
										{
											switch (layoutOL)
											{
												case OBDELIXWindowLayout.DockLeft:
													result = new Padding(4, 4, 4, 5);
													break;
												case OBDELIXWindowLayout.DockRight:
													result = new Padding(4, 4, 4, 5);
													break;
												case OBDELIXWindowLayout.DockTop:
													result = new Padding(4, 4, 4, 4);
													break;
												case OBDELIXWindowLayout.DockBottom:
													result = new Padding(4, 4, 4, 5);
													break;
											}
											break;
										}
									case ObdelixItemType.OlNavigationPane:
										{
											result = new Padding(0, 2, 0, 4);
											break;
										}
									case ObdelixItemType.OlTodoBar:
										{
											result = new Padding(0, 0, 0, 0);
											break;
										}
									case ObdelixItemType.OlReadingPane:
										{
											// Margins are a fixed multiple of the 0-or-1
											// exist_bounds sides, so a side that borders another
											// pane drops to 0. For example, a Right layout with
											// exist = 5 gives (0, 0, 4, 3).
											switch (layoutOL)
											{
												case OBDELIXWindowLayout.Left:
													result = new Padding(0, 8 * exist_bounds.Top, 0, 3 * exist_bounds.Bottom);
													break;
												case OBDELIXWindowLayout.Right:
													result = new Padding(0, 8 * exist_bounds.Top, 4 * exist_bounds.Right, 3 * exist_bounds.Bottom);
													break;
												case OBDELIXWindowLayout.Top:
													result = new Padding(0, 8 * exist_bounds.Top, 4 * exist_bounds.Right, 4 * exist_bounds.Bottom);
													break;
												case OBDELIXWindowLayout.Bottom:
													result = new Padding(0, 4 * exist_bounds.Top, 4 * exist_bounds.Right, 3 * exist_bounds.Bottom);
													break;
												case OBDELIXWindowLayout.Client:
													result = new Padding(0, 8, 4 * exist_bounds.Right, 3 * exist_bounds.Bottom);
													break;
												case OBDELIXWindowLayout.Display:
													break;
											}
											break;
										}
									default:
										{
											// Item types not named above get small fixed margins
											// in side layouts; in Top, Bottom and Client layouts
											// the margins again vanish on sides that report a
											// neighbour.
											switch (layoutOL)
											{
												case OBDELIXWindowLayout.Left:
													result = new Padding(2, 4, 2, 4);
													break;
												case OBDELIXWindowLayout.Right:
													result = new Padding(2, 4, 2, 4);
													break;
												case OBDELIXWindowLayout.Top:
													result = new Padding(2, 4, 4 * exist_bounds.Right, 2);
													break;
												case OBDELIXWindowLayout.Bottom:
													result = new Padding(2, 4, 4 * exist_bounds.Right, 4);
													break;
												case OBDELIXWindowLayout.Client:
													result = new Padding(4 * exist_bounds.Left, 0, 4 * exist_bounds.Right, 4 * exist_bounds.Bottom);
													break;
												case OBDELIXWindowLayout.Display:
													break;
											}
											break;
										}
								}
							}
						}
						break;
					default:
						// The default case also catches versions older than v2007, such as v2003,
						// which fail this test and keep the base padding.
						if ((AppVersion >= OBDELIXHostVersion.v2016))
						{							
							if (fIsInspector)
							{
								switch (layoutOL)
								{
									case OBDELIXWindowLayout.Left:
										result = new Padding(5, 6, 0, 7);
										break;
									case OBDELIXWindowLayout.Right:
										result = new Padding(0, 6, 5, 7);
										break;
									case OBDELIXWindowLayout.Top:
										result = new Padding(5, 6, 5, 0);
										break;
									case OBDELIXWindowLayout.Bottom:
										result = new Padding(5, 0, 5, 7);
										break;
									case OBDELIXWindowLayout.Client:
										result = IsClientLayout() ? new Padding(5, 6, 5, 0) : new Padding(5, 6, 5, 7);
										break;
									case OBDELIXWindowLayout.Display:
										break;
								}
							}
							else
							{
								switch (itemTypeOL)
								{
									case ObdelixItemType.OfficeTaskPane:
										{
											switch (layoutOL)
											{
												case OBDELIXWindowLayout.DockLeft:
													result = new Padding(4, 4, 4, 5);
													break;
												case OBDELIXWindowLayout.DockRight:
													result = new Padding(4, 4, 4, 5);
													break;
												case OBDELIXWindowLayout.DockTop:
													result = new Padding(4, 4, 4, 4);
													break;
												case OBDELIXWindowLayout.DockBottom:
													result = new Padding(4, 4, 4, 5);
													break;
											}
											break;
										}
									case ObdelixItemType.OlNavigationPane:
										{
											result = new Padding(0, 0, 0, 4);
											break;
										}
									case ObdelixItemType.OlTodoBar:
										{
											result = new Padding(0, 0, 0, 0);
											break;
										}
									case ObdelixItemType.OlReadingPane:
										{
											switch (layoutOL)
											{
												case OBDELIXWindowLayout.Left:
													// Same scheme as v2013, but the reading pane's
													// bottom multiplier is 7 instead of 3 in the Left,
													// Right and Bottom layouts, and the Right layout
													// gains a 2-pixel left margin.
													result = new Padding(0, 8 * exist_bounds.Top, 0, 7 * exist_bounds.Bottom);
													break;
												case OBDELIXWindowLayout.Right:
													result = new Padding(2, 8 * exist_bounds.Top, 4 * exist_bounds.Right, 7 * exist_bounds.Bottom);
													break;
												case OBDELIXWindowLayout.Top:
													result = new Padding(0, 8 * exist_bounds.Top, 4 * exist_bounds.Right, 4 * exist_bounds.Bottom);
													break;
												case OBDELIXWindowLayout.Bottom:
													result = new Padding(0, 4 * exist_bounds.Top, 4 * exist_bounds.Right, 7 * exist_bounds.Bottom);
													break;
												case OBDELIXWindowLayout.Client:
													result = new Padding(0, 8, 4 * exist_bounds.Right, 3 * exist_bounds.Bottom);
													break;
												case OBDELIXWindowLayout.Display:
													break;
											}
											break;
										}
									default:
										{
											switch (layoutOL)
											{
												case OBDELIXWindowLayout.Left:
													result = new Padding(2, 4, 2, 4);
													break;
												case OBDELIXWindowLayout.Right:
													result = new Padding(2, 4, 2, 4);
													break;
												case OBDELIXWindowLayout.Top:
													result = new Padding(2, 4, 4 * exist_bounds.Right, 2);
													break;
												case OBDELIXWindowLayout.Bottom:
													result = new Padding(2, 4, 4 * exist_bounds.Right, 4);
													break;
												case OBDELIXWindowLayout.Client:
													result = new Padding(4 * exist_bounds.Left, 0, 4 * exist_bounds.Right, 4 * exist_bounds.Bottom);
													break;
												case OBDELIXWindowLayout.Display:
													break;
											}
											break;
										}
								}
							}
						}
						break;
				}
				return result;
			}
		}
		#endregion

		#region PositionInZOrder
		/// <summary>
		/// Returns a handle value of 1 instead of the base value on v2010 whenever the control is
		/// not hidden, and on v2007 for a Top layout that is not the reading pane.
		/// </summary>
		internal override IntPtr PositionInZOrder
		{
			get
			{
				if (AppVersion == OBDELIXHostVersion.v2010 && !IsHiddenState())
					return new IntPtr(1);
				else
					if (AppVersion == OBDELIXHostVersion.v2007 && FormLayout == OBDELIXWindowLayout.Top && FormItemType != ObdelixItemType.OlReadingPane)
						return new IntPtr(1);
					else
						return base.PositionInZOrder;
			}
		}
		#endregion

		#region EnableSeparator
		/// <summary>
		/// Separators are on by default. In the new design, v2007 turns them off, and a minimized
		/// control shows one only in a vertical pane layout, which overrides the v2007 result.
		/// </summary>
		internal override bool EnableSeparator()
		{
			bool result = true;
			if (NewDesign)
			{
				if (AppVersion == OBDELIXHostVersion.v2007)
					result = false;
				if (this.IsMinimizedState())
					result = PaneLayout == ObdelixPaneLayout.plVertical;					
			}
			return result;
		}
		#endregion

		#region HeaderHeight
		/// <summary>
		/// Heights are design pixels scaled by DPIratio and rounded. For example, v2013 at DPIratio
		/// 1.25 gives Round(28.75) = 29, and a v2007 minimized horizontal dock at 1.5 gives 105. A
		/// result of 0 or less falls back to the base height. This happens on v2010 when the
		/// control is not docked and minimized, and on versions before v2007.
		/// </summary>
		internal override int HeaderHeight
		{
			get
			{
				int height = 0;
				bool isDockLayout = IsDockLayout();
				bool isMinimizedState = IsMinimizedState();
				int minimizedHeight;
				switch (AppVersion)
				{
					case OBDELIXHostVersion.v2007:
						if (isDockLayout)
						{
							if (NewDesign)
								height = (int)Math.Round(28.0 * DPIratio);
							if (isMinimizedState)
							{
								minimizedHeight = PaneLayout == ObdelixPaneLayout.plHorizontal ? 70 : 42;
								height = (int)Math.Round(minimizedHeight * DPIratio);
							}
						}
						break;
					case OBDELIXHostVersion.v2010:
						if (isDockLayout && isMinimizedState)
						{
							minimizedHeight = PaneLayout == ObdelixPaneLayout.plHorizontal ? 66 : 26;
							height = (int)Math.Round(minimizedHeight * DPIratio);
						}
						break;
					case OBDELIXHostVersion.v2013:
					// v2013 shares this branch with the default case. The inner version test keeps
					// older versions at 0, so they reach the base fallback.
					default:
						if ((AppVersion >= OBDELIXHostVersion.v2013))
						{
							height = (int)Math.Round(23.0 * DPIratio);
							if (isDockLayout && isMinimizedState)
							{
								minimizedHeight = PaneLayout == ObdelixPaneLayout.plHorizontal ? 72 : 24;
								height = (int)Math.Round(minimizedHeight * DPIratio);
							}
						}
						break;
				}
				if (height <= 0)
					height = base.HeaderHeight;
				return height;
			}
			set
			{
				base.HeaderHeight = value;
			}
		}
		#endregion

		#region GetButtonSize
		/// <summary>
		/// Takes the base sizes first and then changes only the width of the Minimize button of a
		/// dock-minimized v2007 new-design control. At DPIratio 1.0 that width is 28 - 2 = 26.
		/// </summary>
		internal override void GetButtonSize(OBDELIXDrawControlType kind, ref int AWidth, ref int AHeight)
		{
			base.GetButtonSize(kind, ref AWidth, ref AHeight);
			if (NewDesign)
			{
				if (AppVersion == OBDELIXHostVersion.v2007)
				{
					if (kind == OBDELIXDrawControlType.Minimize && IsDockMinimizedState())
						AWidth = (int)Math.Round(28.0 * DPIratio) - 2;
				}
			}
		}
		#endregion

		#region GetExistingLayouts
		/// <summary>
		/// Returns a bit mask of sides that border another pane: 1 left, 2 right, 4 top, 8 bottom.
		/// An inspector, and any version other than v2010 or v2013 and later, always gets 0.
		/// </summary>
		internal override int GetExistingLayouts()
		{
			int res = 0;
			if (!fIsInspector)
			{
				OBDELIXWindowLayout layoutOL;
				WindowsAPI.RECT h_rect;
				WindowsAPI.RECT rect;
				int delta;
				IntPtr proc;
				if (AppVersion == OBDELIXHostVersion.v2010)
				{
					layoutOL = FormLayout;
					if (this.ItemType == (int)ObdelixItemType.OlReadingPane)
					{
						if (this.AppWindow != null)
						{
							// The pane's ScreenPos is turned into a rectangle and shifted by the
							// parent window's top-left corner, so both rectangles share screen
							// coordinates before they are compared.
							WindowsAPI.GetWindowRect(this.AppWindow.Parent, out h_rect);
							rect = new WindowsAPI.RECT();
							WindowsAPI.WindowPosToRect(this.ScreenPos, ref rect);
							WindowsAPI.OffsetRect(ref rect, h_rect.Left, h_rect.Top);
							// A side counts as bordered only when the edges differ by more than 2
							// pixels. A gap of exactly 2 still counts as flush.
							delta = 2;
							switch (layoutOL)
							{
								case OBDELIXWindowLayout.Left:
								case OBDELIXWindowLayout.Right:
									if (Math.Abs(h_rect.Top - rect.Top) > delta)
										res |= 4;
									if (Math.Abs(h_rect.Bottom - rect.Bottom) > delta)
										res |= 8;
									break;
								case OBDELIXWindowLayout.Top:
								case OBDELIXWindowLayout.Bottom:
									if (Math.Abs(h_rect.Left - rect.Left) > delta)
										res |= 1;
									if (Math.Abs(h_rect.Right - rect.Right) > delta)
										res |= 2;
									break;
								case OBDELIXWindowLayout.Client:
									if (Math.Abs(h_rect.Top - rect.Top) > delta)
										res |= 4;
									if (Math.Abs(h_rect.Bottom - rect.Bottom) > delta)
										res |= 8;
									if (Math.Abs(h_rect.Left - rect.Left) > delta)
										res |= 1;
									if (Math.Abs(h_rect.Right - rect.Right) > delta)
										res |= 2;
									break;
								case OBDELIXWindowLayout.Display:
									break;
							}
						}
					}
					else
					{
						// Here the host's window procedure is called directly with
						// msgExistsLayout, with wParam 1 for left and 2 for right. Only a return
						// value of 77 sets the matching bit. Top and bottom bits are never set on
						// this path.
						if (layoutOL == OBDELIXWindowLayout.Top || layoutOL == OBDELIXWindowLayout.Bottom || layoutOL == OBDELIXWindowLayout.Client)
						{
							proc = WindowsAPI.GetWindowLongCheckUnicode(AppWindow.Handle, GWL_WNDPROC);
							if (WindowsAPI.CallWindowProc(proc, AppWindow.Handle,
										(int)SubclassMessages.msgExistsLayout, (IntPtr)1, IntPtr.Zero) == (IntPtr)77)
								res |= 1;
							if (WindowsAPI.CallWindowProc(proc, AppWindow.Handle,
										(int)SubclassMessages.msgExistsLayout, (IntPtr)2, IntPtr.Zero) == (IntPtr)77)
								res |= 2;
						}
					}
				}
				else
					if ((AppVersion >= OBDELIXHostVersion.v2013))
					{
						layoutOL = FormLayout;
						if (layoutOL == OBDELIXWindowLayout.Top || layoutOL == OBDELIXWindowLayout.Bottom || layoutOL == OBDELIXWindowLayout.Client)
						{
							proc = WindowsAPI.GetWindowLongCheckUnicode(AppWindow.Handle, GWL_WNDPROC);
							if (WindowsAPI.CallWindowProc(proc, AppWindow.Handle,
										(int)SubclassMessages.msgExistsLayout, (IntPtr)1, IntPtr.Zero) == (IntPtr)77)
								res |= 1;
							if (WindowsAPI.CallWindowProc(proc, AppWindow.Handle,
										(int)SubclassMessages.msgExistsLayout, (IntPtr)2, IntPtr.Zero) == (IntPtr)77)
								res |= 2;
						}
					}
			}
			return res;
		}
		#endregion

		#region GetSkinPartOffset
		/// <summary>
		/// From v2013, the header skin part is shifted by one pixel: along x in a horizontal pane
		/// layout and along y otherwise. Other parts and older versions use the base offset.
		/// </summary>
		internal override Point GetSkinPartOffset(ObdelixSkinPartKind kind)
		{
			if ((AppVersion >= OBDELIXHostVersion.v2013))
			{
				if (kind == ObdelixSkinPartKind.Header)
					return PaneLayout == ObdelixPaneLayout.plHorizontal ? new Point(1, 0) : new Point(0, 1);
			}
			return base.GetSkinPartOffset(kind);
		}
		#endregion

		#region GetSuperGridArea
		/// <summary>
		/// From v2013, the host's screen rectangle is trimmed by its visible children. A
		/// "NetUINativeHWNDHost" child cuts the host from whichever side it sits nearer to and can
		/// raise the top edge to its own. An "AwesomeBar" child moves the bottom edge up to its
		/// top. For example, with a host spanning x 0..1000 and such a child at 0..200, the left
		/// gap 0 is smaller than the right gap 800, so Left becomes 200. Later children work on the
		/// already-trimmed rectangle.
		/// </summary>
		internal override WindowsAPI.RECT GetSuperGridArea(IntPtr hostHandle)
		{
			if ((AppVersion >= OBDELIXHostVersion.v2013))
			{
				WindowsAPI.RECT hostRc = new WindowsAPI.RECT();
				WindowsAPI.RECT rect;
				WindowsAPI.GetWindowRect(hostHandle, out hostRc);
				IntPtr hwnd = WindowsAPI.GetWindow(hostHandle, (uint)WindowsAPI.GetWindow_Cmd.GW_CHILD);
				while (hwnd != IntPtr.Zero)
				{
					if (WindowsAPI.IsWindowVisible(hwnd))
					{
						string cname = Utils.GetWindowClassName(hwnd);
						WindowsAPI.GetWindowRect(hwnd, out rect);
						if (cname == "NetUINativeHWNDHost")
						{
							if ((rect.Left - hostRc.Left) < (hostRc.Right - rect.Right))
								hostRc.Left = rect.Right;
							else
								hostRc.Right = rect.Left;
							if (hostRc.Top > rect.Top)
								hostRc.Top = rect.Top;
						}
						else
							if (cname == "AwesomeBar")
							{
								hostRc.Bottom = rect.Top;
							}
					}
					hwnd = WindowsAPI.GetWindow(hwnd, (uint)WindowsAPI.GetWindow_Cmd.GW_HWNDNEXT);
				}
				return hostRc;
			}
			else
				return base.GetSuperGridArea(hostHandle);
		}
		#endregion

		#region adjustment Windows
		/// <summary>
		/// Only hosts older than v2010 really lock window updates. Newer versions report success
		/// without locking anything.
		/// </summary>
		internal override bool ObdelixLockWindowUpdate(IntPtr HwndLock)
		{
			if (AppVersion < OBDELIXHostVersion.v2010)
				return WindowsAPI.APILockWindowUpdate(HwndLock);
			else
				return true;
		}

		#region UpdateAppScrollBar
		internal override void UpdateAppScrollBar()
		{
			// DPIratio is rounded before it is multiplied. For example, 1.25 rounds to 1 and gives
			// 17.
			int scrollH = 17 * (int)Math.Round(DPIratio);
			IntPtr child = IntPtr.Zero;
			IntPtr vScroll = IntPtr.Zero;
			IntPtr hScroll = IntPtr.Zero;
			WindowsAPI.RECT rect;
			Rectangle r;
			Rectangle scrollWindowRect;
			int deltaV = 0;
			bool isVertical = false;
			bool isHorizontal = false;
			if ((AppVersion >= OBDELIXHostVersion.v2010) && (AppWindow != null))
			{
				// Item type 7 is never processed.
				if (ItemType == 7)
					return;
				IntPtr res;
				try
				{
					// Sends msgExists through the saved original window procedure. A reply of 77
					// or any exception ends the method without moving scroll bars.
					res = WindowsAPI.CallWindowProc(AppWindow.OldWindowProc, AppWindow.Handle, (int)SubclassMessages.msgExists, IntPtr.Zero, IntPtr.Zero);
					if ((int)res == 77) // exists subclassing
						return;
				}
				catch (Exception)
				{
					return;
				}
				int scrollX = AppVersion >= OBDELIXHostVersion.v2013 ? 1 : 36;
				child = WindowsAPI.GetWindow(AppWindow.Handle, (uint)WindowsAPI.GetWindow_Cmd.GW_CHILD);
				// If several "NUIScrollbar" children have the same orientation, the last one found
				// in the child order is the one kept.
				while (child != IntPtr.Zero)
				{
					if (Utils.GetWindowClassName(child) == "NUIScrollbar")
					{
						switch (WindowsAPI.GetScrollType(child))
						{
							case WindowsAPI.ScrollType.vertical:
								vScroll = child;
								isVertical = true;
								break;
							case WindowsAPI.ScrollType.horizontal:
								hScroll = child;
								isHorizontal = true;
								break;
						}
					}
					child = WindowsAPI.GetWindow(child, (uint)WindowsAPI.GetWindow_Cmd.GW_HWNDNEXT);
				}
				bool fprocess = true;
				// Only item type 6 reserves deltaV pixels on the right, for example Round(1.0 *
				// 36) = 36 before v2013 and 1 from v2013. Such a window is skipped entirely when
				// its class is "SUPERGRID".
				if (ItemType == 6)
				{
					deltaV = (int)Math.Round(DPIratio * scrollX);
					string cName = Utils.GetWindowClassName(AppWindow.Handle);
					fprocess = cName != "SUPERGRID";
				}
				if (fprocess)
				{
					if (isVertical)
					{
						WindowsAPI.GetWindowRect(AppWindow.Handle, out rect);
						r = WindowsAPI.GetNetRect(rect);
						WindowsAPI.GetWindowRect(vScroll, out rect);
						scrollWindowRect = WindowsAPI.GetNetRect(rect);
						// The window rectangle is moved to the origin, so Right and Bottom become
						// the width and height in client-relative terms.
						r.Offset(-r.Left, -r.Top);
						// The vertical bar is moved only when the window is wider than the bar
						// plus deltaV. For example, with a 500x300 window, a 17-wide bar, deltaV 0
						// and a horizontal bar present at DPIratio 1, the bar goes to x = 483 with
						// height 283.
						if (r.Width - deltaV > scrollWindowRect.Width)
						{
							if (isHorizontal)
								r.Height -= scrollH;
							WindowsAPI.SetWindowPosAndRestoreStyle(vScroll, IntPtr.Zero, r.Right - scrollWindowRect.Width - deltaV, 0, // x, y
								scrollWindowRect.Width, r.Bottom, // width, height
								WindowsAPI.SWP_NOZORDER | WindowsAPI.SWP_NOACTIVATE);
						}
					}
					if (isHorizontal)
					{
						WindowsAPI.GetWindowRect(AppWindow.Handle, out rect);
						r = WindowsAPI.GetNetRect(rect);
						WindowsAPI.GetWindowRect(hScroll, out rect);
						scrollWindowRect = WindowsAPI.GetNetRect(rect);

						// r is read again here, so the height cut from the vertical branch does
						// not carry over. For example, with a 500x300 window, a 20-high bar and a
						// vertical bar present, the bar goes to y = 280 with width 483, offset by
						// deltaV only from v2013.
						r.Offset(-r.Left, -r.Top);
						if (isVertical)
							r.Width -= scrollH;
						WindowsAPI.SetWindowPosAndRestoreStyle(hScroll, IntPtr.Zero, AppVersion >= OBDELIXHostVersion.v2013 ? deltaV : 0, r.Bottom - scrollWindowRect.Height,
							r.Right - deltaV, scrollWindowRect.Height,
							WindowsAPI.SWP_NOZORDER | WindowsAPI.SWP_NOACTIVATE);
					}
				}
			}
		}
		#endregion

		#region EnableUpdateUIState
		/// <summary>
		/// Only an inspector on v2003 with item type 14 turns UI-state updates off; everything else
		/// keeps them.
		/// </summary>
		internal override bool EnableUpdateUIState()
		{
			if (fIsInspector && AppVersion == OBDELIXHostVersion.v2003 && ItemType == 14)
				return false;
			else
				return true;
		}
		#endregion

		#endregion

		#region WndProc
		protected override void WndProc(ref System.Windows.Forms.Message m)
		{
			// On a v2010 host whose owner form is hidden, a request to show this control is
			// removed from the WINDOWPOS. StructureToPtr writes the edited flags back to the
			// memory that LParam points to, so the window manager and base.WndProc see the change.
			if (m.Msg == (int)WindowsAPI.WM.WINDOWPOSCHANGING)
			{
				WindowsAPI.WINDOWPOS windowPos = ObdelixMarshal.PtrToWINDOWPOS(m.LParam);
				bool showing = (windowPos.flags & (int)WindowsAPI.SWP.SWP_SHOWWINDOW) > 0;
				if (showing && Owner != null && Owner.HostVersion == (int)OBDELIXHostVersion.v2010 && !Owner.Visible)
				{
					windowPos.flags = windowPos.flags & ~(int)WindowsAPI.SWP.SWP_SHOWWINDOW;
					System.Runtime.InteropServices.Marshal.StructureToPtr(windowPos, m.LParam, false);
				}
			}
			base.WndProc(ref m);
		}
		#endregion

		#region OnPrint
		/// <summary>
		/// From v2013 printing fills with BackColor and draws the cached pane bitmap as it is.
		/// Unlike the background painter, it does not build the bitmap when it is missing.
		/// </summary>
		protected override void OnPrint(PaintEventArgs e)
		{
			if (AppVersion >= OBDELIXHostVersion.v2013)
			{
				Painter.FillColor(e.Graphics, e.ClipRectangle, this.BackColor);
				if (fPaneBitmap != null)
					e.Graphics.DrawImage(fPaneBitmap, new Point(0, 0));
			}
			else
				base.OnPrint(e);
		}
		#endregion

		#region PaintBackground
		protected override void OnPaintBackground(PaintEventArgs pevent)
		{
			if (AppVersion >= OBDELIXHostVersion.v2013)
			{
				// The clip starts as the whole control, and fMainParts may change it through
				// UpdateRegion before it replaces the graphics clip. The region is disposed after
				// drawing.
				System.Drawing.Region r = new Region(new Rectangle(0, 0, this.Width, this.Height));
				if (fMainParts != null)
					fMainParts.UpdateRegion(r, 0, 0);
				pevent.Graphics.SetClip(r, System.Drawing.Drawing2D.CombineMode.Replace);
				Painter.FillColor(pevent.Graphics, pevent.ClipRectangle, this.BackColor);
				// The pane bitmap is built lazily at the current size and then reused until
				// something clears fPaneBitmap.
				if (fPaneBitmap == null)
					PaintBitmap(Width, Height);
				if (fPaneBitmap != null)
					pevent.Graphics.DrawImage(fPaneBitmap, new Point(0, 0));
				r.Dispose();
			}
			else
				base.OnPaintBackground(pevent);
		}
		#endregion
	}

	/// <summary>
	/// Carries an integer reason code that is set once at construction and is read-only afterwards.
	/// </summary>
	public class ContainerItemsChangedEventArgs : EventArgs
	{
		public int Reason { get { return reason; } }
		int reason = 0;
		internal ContainerItemsChangedEventArgs(int reason)
		{
			this.reason = reason;
		}
	}

	/// <summary>
	/// Plain form kept off the taskbar, which the overlay panel below builds on.
	/// </summary>
	internal class ObdelixRegionShadowForm : Form
	{
		private IntPtr obdelixHandle = IntPtr.Zero;
		private CreateParams fCreateParams = new CreateParams();

		internal ObdelixRegionShadowForm()
			: base()
		{
			ShowInTaskbar = false;
		}

		/// <summary>
		/// The first read stores Handle, which in WinForms creates the window if it does not exist
		/// yet. Later reads return the stored value.
		/// </summary>
		public IntPtr ObdelixHandle
		{
			get
			{
				if (obdelixHandle == IntPtr.Zero)
					obdelixHandle = this.Handle;
				return obdelixHandle;
			}
		}

		/// <summary>
		/// The style is overwritten, not combined, so every window style the base would set is
		/// dropped and only the two clipping flags remain.
		/// </summary>
		protected override CreateParams CreateParams
		{
			get
			{
				fCreateParams = base.CreateParams;
				fCreateParams.Style = WindowsAPI.WS_CLIPSIBLINGS | WindowsAPI.WS_CLIPCHILDREN;
				return fCreateParams;
			}
		}
	}

	/// <summary>
	/// Translucent overlay: 40% opacity over a fixed blue, tied to one drag container.
	/// </summary>
	internal class ObdelixRegionDragPanel : ObdelixRegionShadowForm
	{
		private ObdelixRegionDragContainer dragContainer = null;

		public ObdelixRegionDragPanel(ObdelixRegionDragContainer AContainer)
			: base()
		{
			dragContainer = AContainer;
			this.BackColor = Color.FromArgb(77, 122, 209);
			Opacity = 0.4;
		}

		/// <summary>
		/// Hides the panel first, ordering it after the container's window. SWP_NOMOVE keeps the
		/// position but applies the 0x0 size. The second call then shows it at the requested
		/// bounds. Neither call activates the panel.
		/// </summary>
		internal void SetPosition(int ALeft, int ATop, int AWidth, int AHeight)
		{
			WindowsAPI.SetWindowPosAndRestoreStyle(ObdelixHandle, dragContainer.ObdelixHandle, 0, 0, 0, 0,
				WindowsAPI.SWP_HIDEWINDOW | WindowsAPI.SWP_NOACTIVATE | WindowsAPI.SWP_NOMOVE);
			WindowsAPI.SetWindowPosAndRestoreStyle(ObdelixHandle, dragContainer.ObdelixHandle, ALeft, ATop, AWidth, AHeight,
				WindowsAPI.SWP_SHOWWINDOW | WindowsAPI.SWP_NOACTIVATE);
		}
	}
}
