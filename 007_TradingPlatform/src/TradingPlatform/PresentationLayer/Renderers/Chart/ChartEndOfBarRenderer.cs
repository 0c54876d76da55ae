/*
 * Draws a small floating order panel over a chart which, once armed, sends one order when the
 * chart's history produces its next bar. Draw recomputes a rectangle for every control zone on
 * each pass and paints it, and the mouse handlers hit-test against those same rectangles, so the
 * last layout drives hovering, clicking and dragging. Clicking a zone runs its ZoneAction, which
 * opens a popup editor or list whose callback changes side, quantity, order type, offset or base
 * price. Changing the symbol, account or trading status rebuilds the allowed order types and the
 * trading flag, and ReplaceCacheItemSeries ties the panel to the chart's current history.
 * Position, minimized state and order fields round-trip through hidden settings.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public partial class ChartEndOfBarRenderer : ChartBaseRenderer, ICurrentSymbol, ICurrentAccount
	{
		/// <summary>
		/// Chart the panel draws on; its OnReplaceCacheItemSeries event is subscribed in the
		/// constructor and released in Dispose.
		/// </summary>
		private Chart chart;

		/// <summary>
		/// Supplies the base PlaceOrderRequestParameters for the selected order type when
		/// OnResultSelect builds an order.
		/// </summary>
		private IGetOrderParameters parent;

		/// <summary>
		/// Becomes Drag when the left button goes down on the caption, and while it is Drag every
		/// mouse move repositions the panel; it is reset on each mouse down and on left mouse up.
		/// </summary>
		private ZoneEventType clickedFlag;

		private Symbol symbol;

		private Account account;

		private Side side;

		/// <summary>
		/// Offset passed with the base bar price to Symbol.CalculatePrice; the editor allows
		/// integers from -1000000 to 1000000 in steps of 1.
		/// </summary>
		private int priceOffset;

		/// <summary>
		/// Chooses which field of the bar read in OnResultSelect becomes the order's base price.
		/// </summary>
		private OrderPriceType basePriceType;

		/// <summary>
		/// History of the chart's current series. It is null when the series has no cache item or
		/// uses TICK1 aggregation, and then no bar-close order can fire.
		/// </summary>
		private HistoricalData historicalData;

		/// <summary>
		/// When true, Draw shrinks the panel to its 20px title row and GetHoverZone reports only
		/// the maximize button.
		/// </summary>
		private bool minimized;

		/// <summary>
		/// Armed flag. It is cleared before an order is sent, so each arming produces at most one
		/// order; symbol, account and series changes also clear it.
		/// </summary>
		private bool activated;

		/// <summary>
		/// Set through HoveredZone so the Hovered flags of the old and new zone stay in step.
		/// </summary>
		private Zone hoveredZone;

		private const int ComponentMargin = 5;

		/// <summary>
		/// Flipped by every OnTickAsync call, so the start icon alternates between success colour
		/// and normal colour while the panel is armed and trading is possible.
		/// </summary>
		private bool needToBlink;

		/// <summary>
		/// This brush and the pens below are created in ThemeChanged and stay null until it has run
		/// once.
		/// </summary>
		private SolidBrush backgroundBrush;

		private SolidBrush lineBrush;

		private SolidBrush acceptingBrush;

		private SolidBrush borderBrush;

		private SolidBrush fgBrush;

		private SolidBrush fgActiveBrush;

		private SolidBrush fgEnabledBrush;

		private SolidBrush buttonHoverBrush;

		private Pen borderPen;

		private Pen lineActivePen;

		private const string IconGlyphA = "\uE949";

		private const string IconGlyphB = "\uE966";

		/// <summary>
		/// Offset of the grab point inside the caption, kept so that dragging holds the cursor at
		/// the same spot on the panel.
		/// </summary>
		private Point extendedRenderingPlaceOrderDialogPoint;

		private OrderType selectedOrderType;

		/// <summary>
		/// Copied from Core in UpdateTradingStatus; Locked replaces the status label and activate
		/// switch with a post-only label and removes the switch from hit-testing.
		/// </summary>
		private TradingStatus tradingStatus;

		/// <summary>
		/// Each zone's rectangle is rebuilt on every Draw, in screen order from caption down to the
		/// status row.
		/// </summary>
		private Zone componentCaption = new Zone();

		private Zone componentAll = new Zone();

		private Zone componentMaximized = new Zone();

		private Zone componentSide = new Zone();

		private Zone componentQty = new Zone();

		private Zone componentOrderType = new Zone();

		private Zone componentOffset = new Zone();

		private Zone componentBasePriceType = new Zone();

		private Zone componentActivate = new Zone();

		private Zone componentTitle = new Zone();

		private Zone componentOffsetLabel = new Zone();

		private Zone componentStatus = new Zone();

		private Font defaultFont = Resources.Fonts.Regular1125F;

		private Font defaultFontBold = new Font(Resources.Fonts.Regular1125F, FontStyle.Underline);

		private string buyLabel = lng.Buy;

		private string cancelLabel = lng.Cancel;

		private string sellLabel = lng.Sell;

		/// <summary>
		/// Chart main window client area less 25px at the bottom, refreshed on each Draw;
		/// CreateLocation and TryMove keep the panel inside it.
		/// </summary>
		private Rectangle mainWithoutCaptionRectangle = Rectangle.Empty;

		/// <summary>
		/// Stays Point.Empty until the first mouse move, which AllowTrackCursor treats as being
		/// outside the panel.
		/// </summary>
		private Point currentMouseLocation = Point.Empty;

		/// <summary>
		/// A value of -1 means no position has been chosen yet; CreateLocation then fills in a
		/// default and stores it here.
		/// </summary>
		private int customPlaceOrderDialogPointLeft = -1;

		private int customPlaceOrderDialogPointTop = -1;

		/// <summary>
		/// Result of the last UpdateUsedServices; AllowTrading further requires the global status
		/// to be Allowed.
		/// </summary>
		private bool allowTrading = true;

		/// <summary>
		/// Holds at most three order types, in the fixed order market, limit, stop, as built by
		/// UpdateUsedServices.
		/// </summary>
		private List<OrderType> symbolOrderTypes = new List<OrderType>();

		/// <summary>
		/// Kept in lots; the quantity editor may show notional units and UpdateOrderQuantity
		/// converts them back.
		/// </summary>
		private double quantity = 1d;

		/// <summary>
		/// The setter reruns UpdateUsedServices, which disarms the panel and rebuilds the order
		/// types for the new symbol.
		/// </summary>
		public Symbol CurrentSymbol
		{
			get
			{
				return symbol;
			}
			set
			{
				symbol = value;
				UpdateUsedServices();
			}
		}

		/// <summary>
		/// Like CurrentSymbol, assigning an account disarms the panel and recomputes whether orders
		/// may be placed.
		/// </summary>
		public Account CurrentAccount
		{
			get
			{
				return account;
			}
			set
			{
				account = value;
				UpdateUsedServices();
			}
		}

		private Side Side
		{
			get
			{
				return side;
			}
			set
			{
				side = value;
			}
		}

		private int PriceOffset
		{
			get
			{
				return priceOffset;
			}
			set
			{
				priceOffset = value;
			}
		}

		private OrderPriceType BasePriceType
		{
			get
			{
				return basePriceType;
			}
			set
			{
				basePriceType = value;
			}
		}

		private bool Minimized
		{
			get
			{
				return minimized;
			}
			set
			{
				minimized = value;
			}
		}

		private bool Activated
		{
			get
			{
				return activated;
			}
			set
			{
				activated = value;
			}
		}

		/// <summary>
		/// Assigning the zone already held does nothing; otherwise the previous zone loses Hovered
		/// and the new one gains it, with null allowed on either side.
		/// </summary>
		private Zone HoveredZone
		{
			get
			{
				return hoveredZone;
			}
			set
			{
				if (value != hoveredZone)
				{
					if (hoveredZone != null)
					{
						hoveredZone.Hovered = false;
					}
					hoveredZone = value;
					if (hoveredZone != null)
					{
						hoveredZone.Hovered = true;
					}
				}
			}
		}

		private Rectangle FullRectangle
		{
			get
			{
				return componentAll.ControlRectangle;
			}
		}

		private OrderType SelectedOrderType
		{
			get
			{
				return selectedOrderType;
			}
			set
			{
				selectedOrderType = value;
			}
		}

		/// <summary>
		/// True only when the local flag is set and the trading status is Allowed.
		/// </summary>
		private bool AllowTrading
		{
			get
			{
				if (allowTrading)
				{
					return tradingStatus == TradingStatus.Allowed;
				}
				return false;
			}
		}

		private double Quantity
		{
			get
			{
				return quantity;
			}
			set
			{
				quantity = value;
			}
		}

		/// <summary>
		/// Returns false while the mouse is over the panel, so chart cursor tracking pauses there;
		/// before any mouse move it returns true.
		/// </summary>
		public bool AllowTrackCursor
		{
			get
			{
				if (currentMouseLocation.IsEmpty)
				{
					return true;
				}
				return !FullRectangle.Contains(currentMouseLocation);
			}
		}

		/// <summary>
		/// Wires each clickable zone to its handler; caption, title, status and offset label get no
		/// action, so clicks on them do nothing.
		/// </summary>
		public ChartEndOfBarRenderer(Chart chart, IGetOrderParameters сhartPanelContext)
		{
			parent = сhartPanelContext;
			this.chart = chart;
			this.chart.OnReplaceCacheItemSeries += ReplaceCacheItemSeries;
			componentMaximized.ZoneAction = ButtonMaximize_Click;
			componentActivate.ZoneAction = ButtonActivate_Click;
			componentSide.ZoneAction = ButtonSide_Click;
			componentBasePriceType.ZoneAction = ButtonBasePriceType_Click;
			componentQty.ZoneAction = ButtonQty_Click;
			componentOffset.ZoneAction = ButtonOffset_Click;
			componentOrderType.ZoneAction = ButtonOrderType_Click;
			Localize();
		}

		public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
		{
			if (!Visible)
			{
				return;
			}
			try
			{
				ChartRendererDrawingAdvancedParams advancedParams = (ChartRendererDrawingAdvancedParams)advParams;
				if (advancedParams == null)
				{
					return;
				}
				// The later Draw steps need advancedParams, so the panel is not drawn when
				// advParams is null.
				base.Draw(gr, window, windowsContainer, advParams);
				// The drawable area is recomputed here before CreateLocation reads it to place the
				// panel.
				mainWithoutCaptionRectangle = advancedParams.EvnorixChart.MainWindow.ClientRectangle;
				mainWithoutCaptionRectangle.Height -= 25;
				int width = 115;
				int buttonSize = 20;
				bool isMarketOrderType = SelectedOrderType != null && SelectedOrderType.Behavior == OrderTypeBehavior.Market;
				// Height is 20 when minimized, 112 for a market order type and 166 otherwise.
				// Tracing from the top y, a non-market layout puts side/qty at y+25, order type at
				// y+52, offset at y+79, base price at y+106 and the status row at y+141, ending at
				// y+161; the market layout skips two rows and puts status at y+87, ending at
				// y+107.
				int height = (Minimized ? buttonSize : (isMarketOrderType ? 112 : 166));
				Point location = CreateLocation(new Size(width, height));
				int columnWidth = 50;
				int margin = ComponentMargin;
				// 105 spans two 50px columns plus one margin, and the second column starts 60px
				// right of the panel's left edge.
				int fullRowWidth = 100 + margin;
				int firstColumnX = location.X + margin;
				int secondColumnX = location.X + margin + columnWidth + margin;
				componentAll.ControlRectangle.X = location.X;
				componentAll.ControlRectangle.Y = location.Y;
				componentAll.ControlRectangle.Width = width;
				componentAll.ControlRectangle.Height = height;
				// Drag handle: 90px wide (115 - 5 - 20) and 18 tall, stopping short of the
				// maximize button at the top right.
				componentCaption.ControlRectangle = new Rectangle(location.X, location.Y, width - 5 - buttonSize, 18);
				int lastYOffset = location.Y;
				componentTitle.ControlRectangle = new Rectangle(location.X + buttonSize, lastYOffset, width - buttonSize - buttonSize, buttonSize);
				componentMaximized.ControlRectangle = new Rectangle(location.X + width - buttonSize, lastYOffset, buttonSize, buttonSize);
				lastYOffset += buttonSize + margin;
				componentSide.ControlRectangle = new Rectangle(firstColumnX, lastYOffset, columnWidth, buttonSize);
				componentQty.ControlRectangle = new Rectangle(secondColumnX, lastYOffset, columnWidth, buttonSize);
				lastYOffset += buttonSize + margin + 2;
				componentOrderType.ControlRectangle = new Rectangle(firstColumnX, lastYOffset, fullRowWidth, buttonSize);
				if (isMarketOrderType)
				{
					// Empty rectangles never contain a point, so the hidden offset and base price
					// controls cannot be hovered or clicked.
					componentOffset.ControlRectangle = (componentOffsetLabel.ControlRectangle = (componentBasePriceType.ControlRectangle = Rectangle.Empty));
				}
				else
				{
					lastYOffset += buttonSize + margin + 2;
					componentOffset.ControlRectangle = new Rectangle(firstColumnX, lastYOffset, columnWidth, buttonSize);
					componentOffsetLabel.ControlRectangle = new Rectangle(secondColumnX, lastYOffset, columnWidth, buttonSize);
					lastYOffset += buttonSize + margin + 2;
					componentBasePriceType.ControlRectangle = new Rectangle(firstColumnX, lastYOffset, fullRowWidth, buttonSize);
				}
				lastYOffset += 2 * margin;
				lastYOffset += buttonSize + margin;
				componentStatus.ControlRectangle = new Rectangle(firstColumnX, lastYOffset, columnWidth, buttonSize);
				// The 40px switch is right-aligned in the status row: it starts at x + 5 + 105 -
				// 40 = x + 70.
				componentActivate.ControlRectangle = new Rectangle(firstColumnX + fullRowWidth - 2 * buttonSize, lastYOffset, 2 * buttonSize, buttonSize);
				Utils.DrawLabelBack(gr, componentAll.ControlRectangle, 8, null, backgroundBrush, Application.Instance.Themes.SelectedTheme.PrimaryTextColor, new Pen(acceptingBrush));
				// The start icon uses the success colour only on alternate blink ticks while the
				// panel is armed, trading is allowed and the status is not Locked.
				gr.DrawString(lng.IconStart, Resources.Fonts.IconsFont16, (Activated && needToBlink && allowTrading && tradingStatus != TradingStatus.Locked) ? new SolidBrush(Application.Instance.Themes.SelectedTheme.SuccessColor) : fgBrush, location.X + 10, location.Y + 11, Utils.StringFormatCenterCenter);
				gr.DrawString(lng.IconArrow, Resources.Fonts.IconsFont18, (HoveredZone == componentMaximized) ? fgActiveBrush : fgBrush, location.X + width - 10, location.Y + 11, Utils.StringFormatCenterCenter);
				DrawLabel(gr, componentTitle, buyLabel);
				// A minimized panel shows only its background, the two icons and the title.
				if (!Minimized)
				{
					DrawButtonWithText(gr, componentSide, Side.ToString());
					DrawButton(gr, componentQty, Quantity + " lots");
					DrawButtonWithText(gr, componentOrderType, (SelectedOrderType != null) ? SelectedOrderType.Name : string.Empty);
					if (!isMarketOrderType)
					{
						DrawButton(gr, componentOffset, PriceOffset + "%");
						DrawLabel(gr, componentOffsetLabel, cancelLabel);
						DrawButtonWithText(gr, componentBasePriceType, BasePriceType.GetDescription());
					}
					gr.DrawLine(new Pen(lineBrush.Color), firstColumnX, componentStatus.ControlRectangle.Top - margin - 2, firstColumnX + fullRowWidth, componentStatus.ControlRectangle.Top - margin - 2);
					// Because every Draw rebuilds componentStatus, widening and shifting it here
					// does not build up over repeated draws.
					if (tradingStatus == TradingStatus.Locked)
					{
						componentStatus.ControlRectangle.Width = fullRowWidth;
						componentStatus.ControlRectangle.Y -= 2;
						componentStatus.ControlRectangle.Height += margin;
						DrawLabel(gr, componentStatus, lng.PostOnly);
					}
					else if (!allowTrading)
					{
						componentStatus.ControlRectangle.Width = fullRowWidth;
						componentStatus.ControlRectangle.Y -= 2;
						componentStatus.ControlRectangle.Height += margin;
						DrawLabel(gr, componentStatus, lng.Disabled);
					}
					else
					{
						// Only in this branch is the activate switch drawn, matching GetHoverZone,
						// which also excludes it when trading is disallowed or locked.
						DrawLabel(gr, componentStatus, sellLabel);
						DrawButton(gr, componentActivate, Activated);
					}
				}
			}
			catch
			{
			}
		}

		private void DrawLabel(Graphics g, Zone b, string text)
		{
			g.DrawString(text, defaultFont, fgBrush, b.ControlRectangle, Utils.StringFormatNearCenter);
		}

		private void DrawButton(Graphics g, Zone b, string text)
		{
			if (HoveredZone == b)
			{
				g.DrawString(text, defaultFont, buttonHoverBrush, b.ControlRectangle, Utils.StringFormatNearCenter);
			}
			else
			{
				g.DrawString(text, defaultFont, fgEnabledBrush, b.ControlRectangle, Utils.StringFormatNearCenter);
			}
		}

		/// <summary>
		/// Dropdown-style control: rounded back with an accent border while hovered, text area
		/// narrowed by 25px and shifted 5px right to leave room for an arrow centred 10px from the
		/// right edge.
		/// </summary>
		private void DrawButtonWithText(Graphics gr, Zone b, string text)
		{
			Utils.DrawLabelBack(gr, b.ControlRectangle, 4, null, backgroundBrush, Application.Instance.Themes.SelectedTheme.PrimaryTextColor, (HoveredZone == b) ? lineActivePen : borderPen);
			Rectangle r = b.ControlRectangle;
			r.Width -= 25;
			r.X += 5;
			gr.DrawString(text, defaultFont, (HoveredZone == b) ? fgActiveBrush : fgBrush, r, Utils.StringFormatNearCenter);
			gr.DrawString(lng.IconArrow, Resources.Fonts.IconsFont18, fgBrush, b.ControlRectangle.Right - 10, b.ControlRectangle.Y + 12, Utils.StringFormatCenterCenter);
		}

		/// <summary>
		/// On/off switch: a 40px track inset by 1px (38x18), with a knob 20px wide inset by 5 and
		/// 4px (10x10) that starts 6px from the zone's left edge and moves 20px right when on.
		/// </summary>
		private void DrawButton(Graphics g, Zone b, bool v)
		{
			Rectangle r = b.ControlRectangle;
			r.Width = 40;
			r.Inflate(-1, -1);
			g.FillRectangle(lineBrush, r);
			Rectangle r2 = r;
			r2.Width = 20;
			r2.Inflate(-5, -4);
			if (v)
			{
				r2.X += 20;
			}
			g.FillRectangle(v ? fgEnabledBrush : fgBrush, r2);
		}

		/// <summary>
		/// A caption press stores the grab offset and requests mouse capture so dragging continues
		/// outside the panel; any other left press inside the panel is consumed so the chart does
		/// not react to it.
		/// </summary>
		public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
		{
			clickedFlag = ZoneEventType.None;
			if (e.Button == MouseButtons.Left && Visible)
			{
				if (componentCaption.ControlRectangle.Contains(e.Location))
				{
					extendedRenderingPlaceOrderDialogPoint = new Point(e.Location.X - componentCaption.ControlRectangle.Left, e.Location.Y - componentCaption.ControlRectangle.Top);
					clickedFlag = ZoneEventType.Drag;
					e.NeedMouseCapture = true;
					return true;
				}
				if (FullRectangle.Contains(e.Location))
				{
					return true;
				}
			}
			return base.ProcessMouseDown(e);
		}

		public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
		{
			// Recorded before the visibility check so AllowTrackCursor sees the latest position
			// even while hidden.
			currentMouseLocation = e.Location;
			if (!Visible)
			{
				return false;
			}
			if (clickedFlag == ZoneEventType.Drag)
			{
				TryMove(e.Location);
				e.NeedRedraw = true;
				return true;
			}
			// Hover is recomputed on every move, but a redraw is requested only when the hovered
			// zone actually changes.
			Zone zone = GetHoverZone(e.Location);
			if (zone != hoveredZone)
			{
				HoveredZone = zone;
				e.NeedRedraw = true;
			}
			if (FullRectangle.Contains(e.Location))
			{
				return true;
			}
			return base.ProcessMouseMove(e);
		}

		/// <summary>
		/// Shows the move cursor over the caption and the default cursor elsewhere on the panel.
		/// </summary>
		internal override NativeCursors GetCursor(ChartMouseNativeEventArgs a)
		{
			if (componentCaption.ControlRectangle.Contains(a.Location))
			{
				return NativeCursors.SizeAll;
			}
			if (FullRectangle.Contains(a.Location))
			{
				return NativeCursors.Default;
			}
			return base.GetCursor(a);
		}

		public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
		{
			if (e.Button == MouseButtons.Left && Visible)
			{
				clickedFlag = ZoneEventType.None;
				return base.ProcessMouseUp(e);
			}
			return base.ProcessMouseUp(e);
		}

		/// <summary>
		/// Runs the action of the zone under the pointer, using rectangles from the last Draw; a
		/// zone with no action, or no zone at all, does nothing.
		/// </summary>
		public override bool ProcessMouseClick(ChartMouseNativeEventArgs e)
		{
			if (e.Button == MouseButtons.Left && Visible)
			{
				GetHoverZone(e.Location)?.ZoneAction?.Invoke();
				return base.ProcessMouseClick(e);
			}
			return base.ProcessMouseClick(e);
		}

		public override void ProcessMouseLeave(NativeMouseEventArgs e)
		{
			base.ProcessMouseLeave(e);
			HoveredZone = null;
		}

		/// <summary>
		/// Subtracts the grab offset and clamps into the drawable area. With an area from 0 to 800
		/// wide, a panel 115 wide, a pointer at x 780 and a grab offset of 10, x becomes 770, and
		/// since 885 &gt; 800 it is clamped to 685. The result is stored so the next Draw places
		/// the panel there.
		/// </summary>
		private void TryMove(Point loc)
		{
			int x = loc.X - extendedRenderingPlaceOrderDialogPoint.X;
			int y = loc.Y - extendedRenderingPlaceOrderDialogPoint.Y;
			if (x < mainWithoutCaptionRectangle.Left)
			{
				x = mainWithoutCaptionRectangle.Left;
			}
			else if (x + componentAll.ControlRectangle.Width > mainWithoutCaptionRectangle.Right)
			{
				x = mainWithoutCaptionRectangle.Right - componentAll.ControlRectangle.Width;
			}
			if (y < mainWithoutCaptionRectangle.Top)
			{
				y = mainWithoutCaptionRectangle.Top;
			}
			else if (y + componentAll.ControlRectangle.Height > mainWithoutCaptionRectangle.Bottom)
			{
				y = mainWithoutCaptionRectangle.Bottom - componentAll.ControlRectangle.Height;
			}
			customPlaceOrderDialogPointLeft = x;
			customPlaceOrderDialogPointTop = y;
		}

		/// <summary>
		/// Rebuilds every brush and pen from the selected theme; Draw reads them, so this must run
		/// before the panel can be painted in theme colours.
		/// </summary>
		public override void ThemeChanged(bool applyToTable)
		{
			base.ThemeChanged(applyToTable);
			backgroundBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
			lineBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
			acceptingBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentColor);
			borderBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBorderColor);
			fgBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
			fgActiveBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.ActiveTextColor);
			fgEnabledBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
			buttonHoverBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentHoverColor);
			borderPen = new Pen(Application.Instance.Themes.SelectedTheme.PrimaryBorderColor);
			lineActivePen = new Pen(Application.Instance.Themes.SelectedTheme.AccentColor);
		}

		/// <summary>
		/// Right-clicking inside the visible panel offers a single item that runs
		/// ShowEndOfBarChartCommand against this renderer's chart.
		/// </summary>
		public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
		{
			if (Visible && componentAll.ControlRectangle.Contains(e.Location))
			{
				NativeMenuItem item = new ShowEndOfBarChartCommand(this.chart).ToNativeMenuItem(this.chart.CommandProcessor, NativeMenuClickType.Close);
				item.Text = loc._(lng.ButtonsVisibility, null, lng.Behaviors);
				return new NativeContextMenu
				{
					Items = new List<NativeMenuItem>
					{
						item
					}
				};
			}
			return base.GetContextMenu(e, chart);
		}

		/// <summary>
		/// All entries are hidden, so they only persist state. The order type is saved by Id and
		/// only when one is selected.
		/// </summary>
		public override IList<SettingItem> Settings
		{
			get
			{
				IList<SettingItem> settings = base.Settings;
				settings.Add(new SettingItemInteger(lng.LastY, customPlaceOrderDialogPointLeft, 0)
				{
					VisibilityMode = VisibilityMode.Hidden
				});
				settings.Add(new SettingItemInteger(lng.LastX, customPlaceOrderDialogPointTop, 0)
				{
					VisibilityMode = VisibilityMode.Hidden
				});
				settings.Add(new SettingItemBoolean(lng.Minimized, Minimized, 0)
				{
					VisibilityMode = VisibilityMode.Hidden
				});
				settings.Add(new SettingItemInteger(lng.Side, (int)Side, 0)
				{
					VisibilityMode = VisibilityMode.Hidden
				});
				settings.Add(new SettingItemInteger(lng.BasePriceType, (int)BasePriceType, 0)
				{
					VisibilityMode = VisibilityMode.Hidden
				});
				settings.Add(new SettingItemDouble(lng.Position, Quantity, 0)
				{
					VisibilityMode = VisibilityMode.Hidden
				});
				settings.Add(new SettingItemInteger(lng.PriceOffset, PriceOffset, 0)
				{
					VisibilityMode = VisibilityMode.Hidden
				});
				if (SelectedOrderType != null)
				{
					settings.Add(new SettingItemString(lng.Type, SelectedOrderType.Id, 0)
					{
						VisibilityMode = VisibilityMode.Hidden
					});
				}
				return settings;
			}
			// Each item is optional and is applied only when present; enum fields come back
			// through int casts. The order type is looked up by Id among the current symbol's
			// allowed types, so it becomes null when no symbol is set or the Id is no longer
			// offered.
			set
			{
				base.Settings = value;
				SettingItem itemByPath = value.GetItemByPath(lng.LastY);
				if (itemByPath != null)
				{
					customPlaceOrderDialogPointLeft = (int)itemByPath.Value;
				}
				SettingItem itemByPath2 = value.GetItemByPath(lng.LastX);
				if (itemByPath2 != null)
				{
					customPlaceOrderDialogPointTop = (int)itemByPath2.Value;
				}
				SettingItem itemByPath3 = value.GetItemByPath(lng.Minimized);
				if (itemByPath3 != null)
				{
					Minimized = (bool)itemByPath3.Value;
				}
				SettingItem itemByPath4 = value.GetItemByPath(lng.Side);
				if (itemByPath4 != null)
				{
					Side = (Side)(int)itemByPath4.Value;
				}
				SettingItem itemByPath5 = value.GetItemByPath(lng.BasePriceType);
				if (itemByPath5 != null)
				{
					BasePriceType = (OrderPriceType)(int)itemByPath5.Value;
				}
				SettingItem itemByPath6 = value.GetItemByPath(lng.Position);
				if (itemByPath6 != null)
				{
					Quantity = (double)itemByPath6.Value;
				}
				SettingItem itemByPath7 = value.GetItemByPath(lng.PriceOffset);
				if (itemByPath7 != null)
				{
					PriceOffset = (int)itemByPath7.Value;
				}
				SettingItem selectedOrderType = value.GetItemByPath(lng.Type);
				if (selectedOrderType != null)
				{
					SelectedOrderType = CurrentSymbol?.GetAlowedOrderTypes(OrderTypeUsage.Order).FirstOrDefault((OrderType a) => a.Id == (string)selectedOrderType.Value);
				}
			}
		}

		/// <summary>
		/// Caches the localized title and status labels that Draw writes each pass.
		/// </summary>
		public override void Localize()
		{
			base.Localize();
			buyLabel = loc._(lng.Buy, null, lng.Behaviors);
			cancelLabel = loc._(lng.Cancel, null, lng.Behaviors);
			sellLabel = loc._(lng.Sell, null, lng.Behaviors);
		}

		/// <summary>
		/// Releases both event subscriptions and disarms, so no order can be triggered after
		/// disposal.
		/// </summary>
		public override void Dispose()
		{
			if (chart != null)
			{
				chart.OnReplaceCacheItemSeries -= ReplaceCacheItemSeries;
			}
			Activated = false;
			if (historicalData != null)
			{
				historicalData.NewHistoryItem -= HistoricalBars_NewHistoryItem;
				historicalData = null;
			}
			base.Dispose();
		}

		/// <summary>
		/// Returns false when symbol, history or either bar is missing, when no order type is
		/// selected, or when validation fails (after showing and logging the reason); otherwise it
		/// returns true, also after an exception has been logged.
		/// </summary>
		private bool OnResultSelect(HistoryItemBar a, HistoryItemBar b)
		{
			if (symbol == null || historicalData == null || a == null || b == null)
			{
				return false;
			}
			try
			{
				_ = Core.Instance.Connections[symbol.ConnectionId]?.BusinessObjects?.OrderTypes;
				OrderType orderType = SelectedOrderType;
				if (orderType == null)
				{
					return false;
				}
				// Starts from the parent's parameters for this order type and overrides side, type
				// Id, quantity and sending source.
				PlaceOrderRequestParameters requestParameters = parent.CurrentPlaceOrderParameters(orderType);
				requestParameters.Side = Side;
				requestParameters.OrderTypeId = orderType.Id;
				requestParameters.Quantity = Quantity;
				requestParameters.SendingSource = lng.IT;
				double price = 0.0;
				// The base price comes from bar a, which the caller reads from the history one
				// position back from its end; a BasePriceType outside these cases leaves the price
				// at 0.
				switch (BasePriceType)
				{
				case OrderPriceType.Close:
					price = a.Close;
					break;
				case OrderPriceType.Open:
					price = a.Open;
					break;
				case OrderPriceType.High:
					price = a.High;
					break;
				case OrderPriceType.Low:
					price = a.Low;
					break;
				case OrderPriceType.Bid:
					price = a.Open;
					break;
				}
				// The offset is applied to the base price here; market orders then get neither a
				// limit nor a trigger price.
				price = requestParameters.Symbol.CalculatePrice(price, PriceOffset);
				if (orderType.Behavior == OrderTypeBehavior.Limit)
				{
					requestParameters.Price = price;
				}
				if (orderType.Behavior == OrderTypeBehavior.Stop)
				{
					requestParameters.TriggerPrice = price;
				}
				ValidateResult validationResult = requestParameters.OrderType.ValidateOrderRequestParameters(requestParameters);
				if (validationResult.State == ValidateState.Fail)
				{
					Application.Instance.Notifications.ShowError(validationResult.Reason);
					Core.Instance.Loggers.Log(lng._Couldn_t + requestParameters.ToString() + lng.Because + validationResult.Reason);
					return false;
				}
				// Sending runs on the thread pool, so the history event handler returns without
				// waiting for order placement.
				Task.Run(delegate
				{
					Core.Instance.PlaceOrder(requestParameters);
				});
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
			return true;
		}

		/// <summary>
		/// Disarms first, then decides whether trading is possible and rebuilds the order type
		/// list. Trading is disabled when there is no symbol, when symbol and account have
		/// different connection ids and the symbol's id is not lng.Emulator, when CreateOrder is
		/// not allowed, or when that check throws.
		/// </summary>
		private void UpdateUsedServices()
		{
			try
			{
				Activated = false;
				bool tempAllowTrading = true;
				if (symbol == null)
				{
					tempAllowTrading = false;
				}
				else
				{
					try
					{
						if (CurrentSymbol != null && CurrentAccount != null && CurrentSymbol.ConnectionId != CurrentAccount.ConnectionId && CurrentSymbol.ConnectionId != lng.Emulator)
						{
							tempAllowTrading = false;
						}
						else if (TradingOperations.IsAllowed(TradingOperation.CreateOrder, new TradingOperationParameters
						{
							Symbol = CurrentSymbol,
							Account = CurrentAccount
						}).Status == TradingOperationStatus.NotAllowed)
						{
							tempAllowTrading = false;
						}
					}
					catch
					{
						tempAllowTrading = false;
					}
				}
				// For each of market, limit and stop, the type whose Id matches the named constant
				// is preferred and the first one with the matching behaviour is the fallback; both
				// must carry the Order usage flag.
				List<OrderType> orderTypes = CurrentSymbol?.GetAlowedOrderTypes(OrderTypeUsage.Order)?.ToList();
				symbolOrderTypes = new List<OrderType>();
				OrderType marketOrderType = orderTypes?.FirstOrDefault((OrderType a) => a.Id == lng.Market && (a.Usage & OrderTypeUsage.Order) == OrderTypeUsage.Order);
				if (marketOrderType == null)
				{
					marketOrderType = orderTypes?.FirstOrDefault((OrderType a) => a.Behavior == OrderTypeBehavior.Market && (a.Usage & OrderTypeUsage.Order) == OrderTypeUsage.Order);
				}
				if (marketOrderType != null)
				{
					symbolOrderTypes.Add(marketOrderType);
				}
				OrderType limitOrderType = orderTypes?.FirstOrDefault((OrderType a) => a.Id == lng.Limit && (a.Usage & OrderTypeUsage.Order) == OrderTypeUsage.Order);
				if (limitOrderType == null)
				{
					limitOrderType = orderTypes?.FirstOrDefault((OrderType a) => a.Behavior == OrderTypeBehavior.Limit && (a.Usage & OrderTypeUsage.Order) == OrderTypeUsage.Order);
				}
				if (limitOrderType != null)
				{
					symbolOrderTypes.Add(limitOrderType);
				}
				OrderType stopOrderType = orderTypes?.FirstOrDefault((OrderType a) => a.Id == lng.StopMarket && (a.Usage & OrderTypeUsage.Order) == OrderTypeUsage.Order);
				if (stopOrderType == null)
				{
					stopOrderType = orderTypes?.FirstOrDefault((OrderType a) => a.Behavior == OrderTypeBehavior.Stop && (a.Usage & OrderTypeUsage.Order) == OrderTypeUsage.Order);
				}
				if (stopOrderType != null)
				{
					symbolOrderTypes.Add(stopOrderType);
				}
				// With no usable types, trading is disabled; otherwise the current selection is
				// kept when still offered and replaced by the first entry (market when present)
				// when not.
				if (symbolOrderTypes.Count == 0)
				{
					SelectedOrderType = null;
					tempAllowTrading = false;
				}
				else if (!symbolOrderTypes.Contains(SelectedOrderType))
				{
					SelectedOrderType = symbolOrderTypes[0];
				}
				allowTrading = tempAllowTrading;
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
				allowTrading = false;
				symbolOrderTypes = new List<OrderType>();
			}
		}

		/// <summary>
		/// Opens the quantity editor at the side button's screen position; it reads symbol without
		/// a null check, so a current symbol is required. For symbols not shown in lots, limits are
		/// scaled by LotSize and the step is NotionalValueStep: with LotSize 100000 and MinLot 0.01
		/// the minimum is 1000, and a quantity of 1 lot is shown as 100000.
		/// </summary>
		private void CustomPlaceOrderDialog()
		{
			if (Minimized)
			{
				return;
			}
			Point point = componentSide.ControlRectangle.Location;
			if (chart != null)
			{
				point = chart.PointToScreen(point.X, point.Y);
			}
			point.Y += -1;
			point.X = point.X;
			SettingItemDouble si = new SettingItemDouble(lng.Qty, Quantity, 0)
			{
				UseTradingNumeric = true
			};
			decimal lotMultiplier = 1m;
			if (!Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType))
			{
				lotMultiplier = new decimal(symbol.LotSize);
			}
			si.Minimum = (double)((decimal)symbol.MinLot * lotMultiplier);
			si.Maximum = (double)((decimal)symbol.MaxLot * lotMultiplier);
			si.Increment = (double)((!Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType)) ? new decimal(symbol.NotionalValueStep) : ((decimal)symbol.LotStep));
			// Decimal places follow the increment, so a step of 0.01 gives two decimals in the
			// editor.
			si.DecimalPlaces = CoreMath.GetValuePrecision((decimal)si.Increment);
			si.Value = (double)(decimal)(Quantity * (double)lotMultiplier);
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = lng.PopupEdit,
				Parameters = new PluginParameters().Add(lng.Size, new Size(105, 30)).Add(lng.Location, point)
					.Add(lng.Edit, si)
					.Add(lng.Callback, delegate(object value)
					{
						UpdateOrderQuantity(value);
					})
			});
		}

		/// <summary>
		/// Offers the entries of symbolOrderTypes in their stored order; each item's delegate
		/// captures its own order type from the loop.
		/// </summary>
		private void CustomOrderTypeDropdown()
		{
			List<NativeMenuItem> nativeMenuItems = new List<NativeMenuItem>();
			foreach (OrderType orderType in symbolOrderTypes)
			{
				nativeMenuItems.Add(new NativeMenuItem
				{
					Text = orderType.Name,
					Action = delegate
					{
						SelectedOrderType = orderType;
					}
				});
			}
			NativeContextMenu menu = new NativeContextMenu
			{
				MenuType = ContextMenuType.Text,
				Items = nativeMenuItems
			};
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = lng.PopupList,
				Parameters = new PluginParameters(lng.Edit, menu).Add(lng.Location, menu.Position)
			});
		}

		/// <summary>
		/// Opens an integer editor for the offset at the offset button's screen position; nothing
		/// opens while minimized.
		/// </summary>
		private void CustomPlaceOffsetDialog()
		{
			if (!Minimized)
			{
				Point point = componentOffset.ControlRectangle.Location;
				if (chart != null)
				{
					point = chart.PointToScreen(point.X, point.Y);
				}
				point.Y += -1;
				point.X = point.X;
				SettingItemInteger si = new SettingItemInteger(lng.Offset, PriceOffset, 0)
				{
					UseTradingNumeric = true,
					Minimum = -1000000,
					Maximum = 1000000,
					Increment = 1,
					Value = PriceOffset
				};
				Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
				{
					Name = lng.PopupEdit,
					Parameters = new PluginParameters().Add(lng.Size, new Size(105, 30)).Add(lng.Location, point)
						.Add(lng.Edit, si)
						.Add(lng.Callback, delegate(object value)
						{
							UpdateOrderOffset(value);
						})
				});
			}
		}

		/// <summary>
		/// Takes the global trading status and recomputes permissions, which also disarms the
		/// panel.
		/// </summary>
		public void UpdateTradingStatus()
		{
			tradingStatus = Core.Instance.TradingStatus;
			UpdateUsedServices();
		}

		/// <summary>
		/// Offers Buy and Sell; picking one sets the side and redraws the chart.
		/// </summary>
		private void CustomSidesModeDropdown()
		{
			if (!Minimized)
			{
				List<Side> sideTypes = new List<Side>
				{
					Side.Buy,
					Side.Sell
				};
				List<NativeMenuItem> nativeMenuItems = new List<NativeMenuItem>();
				foreach (Side sideType in sideTypes)
				{
					nativeMenuItems.Add(new NativeMenuItem
					{
						Text = sideType.ToString(),
						Action = delegate
						{
							Side = sideType;
							chart?.RedrawBuffer();
						}
					});
				}
				NativeContextMenu menu = new NativeContextMenu
				{
					MenuType = ContextMenuType.Text,
					Items = nativeMenuItems
				};
				Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
				{
					Name = lng.PopupList,
					Parameters = new PluginParameters(lng.Edit, menu).Add(lng.Location, menu.Position)
				});
			}
		}

		/// <summary>
		/// Offers Close, Open, High, Low and Bid, labelled by their descriptions, and redraws after
		/// a choice.
		/// </summary>
		private void CustomBasePriceTypeDropdown()
		{
			if (!Minimized)
			{
				List<OrderPriceType> orderPriceTypes = new List<OrderPriceType>
				{
					OrderPriceType.Close,
					OrderPriceType.Open,
					OrderPriceType.High,
					OrderPriceType.Low,
					OrderPriceType.Bid
				};
				List<NativeMenuItem> nativeMenuItems = new List<NativeMenuItem>();
				foreach (OrderPriceType orderPriceType in orderPriceTypes)
				{
					nativeMenuItems.Add(new NativeMenuItem
					{
						Text = orderPriceType.GetDescription(),
						Action = delegate
						{
							BasePriceType = orderPriceType;
							chart?.RedrawBuffer();
						}
					});
				}
				NativeContextMenu menu = new NativeContextMenu
				{
					MenuType = ContextMenuType.Text,
					Items = nativeMenuItems
				};
				Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
				{
					Name = lng.PopupList,
					Parameters = new PluginParameters(lng.Edit, menu).Add(lng.Location, menu.Position)
				});
			}
		}

		/// <summary>
		/// Disarms and detaches from the previous history before taking the new one, so a single
		/// history at most feeds HistoricalBars_NewHistoryItem.
		/// </summary>
		private void ReplaceCacheItemSeries(ChartCashItemSeries fd)
		{
			Activated = false;
			if (historicalData != null)
			{
				historicalData.NewHistoryItem -= HistoricalBars_NewHistoryItem;
			}
			if (fd.CashItem != null && fd.CashItem.historicalData != null && fd.CashItem.historicalData.Aggregation.GetPeriod != Period.TICK1)
			{
				if (fd.CashItem.historicalData.Aggregation.GetPeriod != Period.TICK1)
				{
					historicalData = fd.CashItem.historicalData;
					historicalData.NewHistoryItem += HistoricalBars_NewHistoryItem;
				}
				else
				{
					historicalData = null;
				}
			}
			else
			{
				historicalData = null;
			}
		}

		/// <summary>
		/// Fires only while armed, with trading allowed and status Allowed; disarming before
		/// OnResultSelect keeps later bars from sending again until the user re-arms.
		/// </summary>
		private void HistoricalBars_NewHistoryItem(object sender, HistoryEventArgs e)
		{
			if (Activated && tradingStatus == TradingStatus.Allowed && allowTrading)
			{
				Activated = false;
				OnResultSelect(historicalData[1, SeekOriginHistory.End] as HistoryItemBar, e.HistoryItem as HistoryItemBar);
			}
		}

		/// <summary>
		/// Zones are tested in a fixed priority order; the maximize button is found even when
		/// minimized, and the activate switch only when trading is allowed and not locked.
		/// </summary>
		private Zone GetHoverZone(Point point)
		{
			if (componentMaximized.ControlRectangle.Contains(point))
			{
				return componentMaximized;
			}
			if (!Minimized && componentSide.ControlRectangle.Contains(point))
			{
				return componentSide;
			}
			if (!Minimized && componentQty.ControlRectangle.Contains(point))
			{
				return componentQty;
			}
			if (!Minimized && componentOrderType.ControlRectangle.Contains(point))
			{
				return componentOrderType;
			}
			if (!Minimized && componentOffset.ControlRectangle.Contains(point))
			{
				return componentOffset;
			}
			if (!Minimized && componentBasePriceType.ControlRectangle.Contains(point))
			{
				return componentBasePriceType;
			}
			if (!Minimized && allowTrading && tradingStatus != TradingStatus.Locked && componentActivate.ControlRectangle.Contains(point))
			{
				return componentActivate;
			}
			return null;
		}

		/// <summary>
		/// Fills in defaults on first use and stores them: with an area 600 tall and a panel 166
		/// tall the top becomes 434, and with an area 800 wide and a panel 115 wide the left
		/// becomes (800 - 115) / 2 = 342. Stored values are then clamped only against the bottom
		/// and right edges.
		/// </summary>
		private Point CreateLocation(Size size)
		{
			Rectangle spaceForSinglePosition = mainWithoutCaptionRectangle;
			if (customPlaceOrderDialogPointTop == -1)
			{
				customPlaceOrderDialogPointTop = spaceForSinglePosition.Bottom - size.Height;
			}
			int yResult = customPlaceOrderDialogPointTop;
			if (customPlaceOrderDialogPointTop > spaceForSinglePosition.Bottom - size.Height)
			{
				yResult = spaceForSinglePosition.Bottom - size.Height;
			}
			if (customPlaceOrderDialogPointLeft < 0)
			{
				customPlaceOrderDialogPointLeft = (spaceForSinglePosition.Width - size.Width) / 2;
			}
			int xResult = customPlaceOrderDialogPointLeft;
			if (customPlaceOrderDialogPointLeft > spaceForSinglePosition.Right - size.Width)
			{
				xResult = spaceForSinglePosition.Right - size.Width;
			}
			return new Point(xResult, yResult);
		}

		/// <summary>
		/// Each call flips the blink phase used by the start icon in Draw.
		/// </summary>
		public void OnTickAsync()
		{
			needToBlink = !needToBlink;
		}

		private void ButtonMaximize_Click()
		{
			Minimized = !Minimized;
			chart.RedrawBuffer();
		}

		/// <summary>
		/// Arming requires a licence rule item or a per-symbol rule for the same key; without
		/// either, a licence error is raised and the panel stays off. Disarming is never blocked.
		/// </summary>
		private void ButtonActivate_Click()
		{
			if (!Activated && Core.Instance.Licences.GetLicenceRuleItem(lng.EvnorixPlayerCorporate) == null && !Core.Instance.RulesManager.IsAllowedBySymbol(CurrentSymbol, lng.EvnorixPlayerCorporate))
			{
				Core.Instance.Licences.OnLicenceCheckError(lng.ControlPanel);
				return;
			}
			Activated = !Activated;
			chart.RedrawBuffer();
		}

		private void ButtonSide_Click()
		{
			CustomSidesModeDropdown();
		}

		private void ButtonBasePriceType_Click()
		{
			CustomBasePriceTypeDropdown();
		}

		private void ButtonQty_Click()
		{
			CustomPlaceOrderDialog();
		}

		private void ButtonOffset_Click()
		{
			CustomPlaceOffsetDialog();
		}

		private void ButtonOrderType_Click()
		{
			CustomOrderTypeDropdown();
		}

		/// <summary>
		/// Converts editor input back to lots: for symbols not shown in lots, 50000 with LotSize
		/// 100000 becomes 0.5. Values that are not double are ignored, but the chart is still
		/// redrawn.
		/// </summary>
		private void UpdateOrderQuantity(object e)
		{
			if (e is double)
			{
				double value = (double)e;
				Quantity = ((!Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType)) ? (value / CurrentSymbol.LotSize) : value);
			}
			chart?.RedrawBuffer();
		}

		/// <summary>
		/// Values that are not int leave the offset unchanged; the chart is redrawn either way.
		/// </summary>
		private void UpdateOrderOffset(object e)
		{
			if (e is int)
			{
				PriceOffset = (int)e;
			}
			chart?.RedrawBuffer();
		}
	}
}
