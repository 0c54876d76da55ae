/*
 * Draws a small draggable order-entry panel over a chart and turns mouse input on it into orders.
 * The panel has sell and buy buttons showing the bid and the ask, a spread caption, and a row
 * below it for quantity, order type, price and time in force. Each Draw recomputes every zone
 * rectangle from measured text, and the mouse handlers hit-test against those stored rectangles
 * for hovering, dragging the header and running each zone's ClickAction. Changing the symbol or
 * account rebuilds the order-type list, which in turn rebuilds the time-in-force list. Editor and
 * menu plugins write Quantity, Price, SelectedOrderType or _timeInForce back through callbacks,
 * and a buy or sell click sends those values through the order-parameters provider.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using 난;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using 너;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class ChartQuickOERenderer : ChartBaseRenderer, ICurrentSymbol, ICurrentAccount
{
    private Chart _chart;
    private IGetOrderParameters _orderParametersProvider;
    private const string ConfirmOrderPlacementKey = "ConfirmOrderPlacement";
    private SolidBrush _backgroundBrush;
    private SolidBrush _secondaryBackBrush;
    private SolidBrush _hoverBrush;
    private SolidBrush _buyBrush;
    private SolidBrush _sellBrush;
    private SolidBrush _textBrush;
    private SolidBrush _buyHoverTextBrush;
    private SolidBrush _sellHoverTextBrush;
    /// <summary>
    /// Set to Dragging only by a left press on the header, and cleared by the next press or left
    /// release.
    /// </summary>
    private QuickOrderEntryDragState _dragState;
    /// <summary>
    /// Cursor position relative to the header's top-left corner when the drag began, so the panel
    /// keeps its grip point instead of jumping to the cursor.
    /// </summary>
    private Point _dragOffset;
    private Symbol _currentSymbol;
    private Account _currentAccount;
    private bool _isSwitchSidesEnabled;
    private QuickOrderEntryZone _hoveredZone;
    private const int Spacing = 5;
    private TradingStatus _tradingStatus;
    private OrderType _selectedOrderType;
    private TimeInForce _timeInForce;
    private QuickOrderEntryZone _sellCaptionZone = new QuickOrderEntryZone();
    private QuickOrderEntryZone _buyCaptionZone = new QuickOrderEntryZone();
    private QuickOrderEntryZone _spreadZone = new QuickOrderEntryZone();
    private QuickOrderEntryZone _headerZone = new QuickOrderEntryZone();
    private QuickOrderEntryZone _panelZone = new QuickOrderEntryZone();
    private QuickOrderEntryZone _buyZone = new QuickOrderEntryZone();
    private QuickOrderEntryZone _sellZone = new QuickOrderEntryZone();
    private QuickOrderEntryZone _quantityZone = new QuickOrderEntryZone();
    private QuickOrderEntryZone _orderTypeZone = new QuickOrderEntryZone();
    private QuickOrderEntryZone _priceZone = new QuickOrderEntryZone();
    private QuickOrderEntryZone _timeInForceZone = new QuickOrderEntryZone();
    /// <summary>
    /// Stays Point.Empty until the first mouse move, which AllowTrackCursor treats as the cursor
    /// being outside the panel.
    /// </summary>
    private Point _lastMouseLocation = Point.Empty;
    /// <summary>
    /// A value of -1 means the panel has not been placed yet, and GetPanelLocation then picks a
    /// default spot; settings can also restore a saved position here.
    /// </summary>
    private int _panelX = -1;
    private int _panelY = -1;
    /// <summary>
    /// Chart main-window client area less a 25 px strip at the bottom, refreshed on every Draw and
    /// used to clamp both placement and dragging.
    /// </summary>
    private Rectangle _clientBounds = Rectangle.Empty;
    private string _buyCaption = g.qf.냤낾();
    private string _sellCaption = g.qf.냤낓();
    private bool _tradingAllowed = true;
    private List<OrderType> _orderTypes = new List<OrderType>();
    private List<TimeInForce> _timeInForces = new List<TimeInForce>();
    /// <summary>
    /// Kept in lots; the quantity editor converts to and from units when the symbol is not shown in
    /// lots.
    /// </summary>
    private double _quantity = 1.0;
    /// <summary>
    /// NaN means no usable quote was available; Draw refills it from Bid or Last once one arrives.
    /// </summary>
    private double _price = 1.0;

    /// <summary>
    /// Keeps the IsHovered flag set on at most one zone by clearing it on the old zone before
    /// setting it on the new one; the reference check skips the work when the zone is unchanged.
    /// </summary>
    private QuickOrderEntryZone HoveredZone
    {
        get
        {
            return _hoveredZone;
        }
        set
        {
            if ((object)value == (object)_hoveredZone)
            {
                return;
            }
            if (_hoveredZone != null)
            {
                _hoveredZone.IsHovered = false;
            }
            _hoveredZone = value;
            if (_hoveredZone != null)
            {
                _hoveredZone.IsHovered = true;
            }
        }
    }

    public Symbol CurrentSymbol
    {
        get
        {
            return _currentSymbol;
        }
        set
        {
            // Any symbol change rebuilds the order types and resets quantity and price, so setting
            // the same symbol again still discards the user's edits.
            _currentSymbol = value;
            UpdateOrderTypes();
        }
    }

    public Account CurrentAccount
    {
        get
        {
            return _currentAccount;
        }
        set
        {
            _currentAccount = value;
            UpdateOrderTypes();
        }
    }

    public bool IsSwitchSidesEnabled
    {
        get
        {
            return _isSwitchSidesEnabled;
        }
        set
        {
            _isSwitchSidesEnabled = value;
        }
    }

    /// <summary>
    /// False while the cursor is over the panel or its control row, and true before any mouse move
    /// has been recorded.
    /// </summary>
    public bool AllowTrackCursor
    {
        get
        {
            if (_lastMouseLocation.IsEmpty)
            {
                return true;
            }
            return !FullRectangle.Contains(_lastMouseLocation);
        }
    }

    /// <summary>
    /// Stretches the panel bounds down to the control row and right to the time-in-force box, plus
    /// a 5 px margin. For example, a panel at Y 200 with height 51 ends at 251; the row starts at
    /// 256 and ends at 272, so the height grows by 272 - 251 + 5 = 26, giving 77.
    /// </summary>
    private Rectangle FullRectangle
    {
        get
        {
            Rectangle a = _panelZone.Bounds;
            a.Height += _quantityZone.Bounds.Bottom - a.Bottom + 5;
            a.Width += _timeInForceZone.Bounds.Right - a.Right + 5;
            return a;
        }
    }

    private bool AllowTrading
    {
        get
        {
            // Both the connection-level flag computed in UpdateOrderTypes and the cached platform
            // status must allow trading.
            return _tradingAllowed && _tradingStatus == TradingStatus.Allowed;
        }
    }

    private OrderType SelectedOrderType
    {
        get
        {
            return _selectedOrderType;
        }
        set
        {
            // Changing the order type changes which time-in-force values are valid, so the list is
            // rebuilt right away.
            _selectedOrderType = value;
            UpdateTimeInForces();
        }
    }

    private double Quantity
    {
        get
        {
            return _quantity;
        }
        set
        {
            _quantity = value;
        }
    }

    private double Price
    {
        get
        {
            return _price;
        }
        set
        {
            _price = value;
        }
    }

    public ChartQuickOERenderer(Chart chart, IGetOrderParameters сhartPanelContext)
    {
        _orderParametersProvider = сhartPanelContext;
        _chart = chart;
        // Only these six zones get actions; the header, panel, caption and spread zones never act
        // on a click.
        _buyZone.ClickAction = OnBuyClick;
        _sellZone.ClickAction = OnSellClick;
        _quantityZone.ClickAction = OnQuantityClick;
        _orderTypeZone.ClickAction = OnOrderTypeClick;
        _priceZone.ClickAction = OnPriceClick;
        _timeInForceZone.ClickAction = OnTimeInForceClick;
    }

    public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
    {
        if (!Visible)
        {
            return;
        }
        try
        {
            // The drawing parameters supply the chart window and font; without them nothing can be
            // laid out, so the frame is skipped.
            ChartRendererDrawingAdvancedParams chartRendererDrawingAdvancedParams = (ChartRendererDrawingAdvancedParams)advParams;
            if (chartRendererDrawingAdvancedParams == null)
            {
                return;
            }
            // Fills a missing price from the bid, or from the last trade if there is no bid, so
            // limit and stop orders start near the market.
            if ((object)_currentSymbol != null && Price.IsNanOrDefault())
            {
                if (!CurrentSymbol.Bid.IsNanOrDefault())
                {
                    Price = CurrentSymbol.Bid;
                }
                else if (!CurrentSymbol.Last.IsNanOrDefault())
                {
                    Price = CurrentSymbol.Last;
                }
            }
            base.Draw(gr, window, windowsContainer, advParams);
            Font regular15F = Resources.Fonts.Regular15F;
            Font font = chartRendererDrawingAdvancedParams.Font;
            Font regular9F = Resources.Fonts.Regular9F;
            // The client area must be set before GetPanelLocation runs below, because placement is
            // clamped against it.
            _clientBounds = chartRendererDrawingAdvancedParams.EvnorixChart.MainWindow.ClientRectangle;
            _clientBounds.Height -= 25;
            string s = _currentSymbol.FormatPrice(_currentSymbol.Bid);
            string s2 = _currentSymbol.FormatPrice(_currentSymbol.Ask);
            string s3 = (CurrentSymbol.Spread.IsNanOrDefault() ? g.qf.냝() : _currentSymbol.Spread.ToString());
            // Both buttons get the same width: the wider of the bid and ask strings plus 10 px. If
            // they measure 60 and 64 px, num is 74 and the panel width is 5 + 74 + 5 + 74 + 5 =
            // 163.
            int num = Math.Max((int)gr.MeasureString(s, regular15F).Width, (int)gr.MeasureString(s2, regular15F).Width) + 10;
            int num2 = 5 + num + 5 + num + 5;
            Size size = new Size(num2, 51);
            Point point = GetPanelLocation(size);
            string @string = _currentSymbol.FormatQuantity(Quantity, Application.Instance.NeedDisplayQuantityInLots(_currentSymbol.SymbolType));
            // Each control box is its text width plus 10 px, but never narrower than 40 px (30 px
            // for time in force), so short values remain easy to click.
            int num3 = Math.Max((int)gr.MeasureString(@string, regular9F).Width + 10, 40);
            string string2 = ((SelectedOrderType == null) ? string.Empty : SelectedOrderType.Name);
            int width = Math.Max((int)gr.MeasureString(string2, regular9F).Width + 10, 40);
            string text = _currentSymbol.FormatPrice(Price);
            int num4 = Math.Max((int)gr.MeasureString(text, regular9F).Width + 10, 40);
            string text2 = ((_timeInForce == TimeInForce.Unknown) ? string.Empty : _timeInForce.ToString());
            int width2 = Math.Max((int)gr.MeasureString(text2, regular9F).Width + 10, 30);
            _panelZone.Bounds.X = point.X;
            _panelZone.Bounds.Y = point.Y;
            _panelZone.Bounds.Width = num2;
            _panelZone.Bounds.Height = 51;
            _headerZone.Bounds = new Rectangle(point.X, point.Y, num2, 18);
            // Captions sit on a 12 px row at Y+3 and buttons take 30 px from Y+16, so both fit
            // inside the 51 px panel. Switching sides only swaps which button takes the left slot.
            if (IsSwitchSidesEnabled)
            {
                _sellZone.Bounds = new Rectangle(point.X + 5, point.Y + 16, num, 30);
                _buyZone.Bounds = new Rectangle(_sellZone.Bounds.Right + 5, point.Y + 16, num, 30);
                _sellCaptionZone.Bounds = new Rectangle(point.X + 5, point.Y + 3, num, 12);
                _buyCaptionZone.Bounds = new Rectangle(_sellCaptionZone.Bounds.Right + 5, point.Y + 3, num, 12);
            }
            else
            {
                _buyZone.Bounds = new Rectangle(point.X + 5, point.Y + 16, num, 30);
                _sellZone.Bounds = new Rectangle(_buyZone.Bounds.Right + 5, point.Y + 16, num, 30);
                _buyCaptionZone.Bounds = new Rectangle(point.X + 5, point.Y + 3, num, 12);
                _sellCaptionZone.Bounds = new Rectangle(_buyCaptionZone.Bounds.Right + 5, point.Y + 3, num, 12);
            }
            // The spread caption spans the whole panel width on the caption row, so centered text
            // falls between the two side captions.
            _spreadZone.Bounds = new Rectangle(point.X, point.Y + 3, num2, 12);
            // The control row starts 5 px below the panel, and each box is chained 5 px to the
            // right of the one before it.
            _quantityZone.Bounds = new Rectangle(point.X + 5, _panelZone.Bounds.Bottom + 5, num3, 16);
            _orderTypeZone.Bounds = new Rectangle(_quantityZone.Bounds.Right + 5, _panelZone.Bounds.Bottom + 5, width, 16);
            _priceZone.Bounds = new Rectangle(_orderTypeZone.Bounds.Right + 5, _panelZone.Bounds.Bottom + 5, num4, 16);
            _timeInForceZone.Bounds = new Rectangle(_priceZone.Bounds.Right + 5, _panelZone.Bounds.Bottom + 5, width2, 16);
            난낸.낿(gr, _panelZone.Bounds, 8, null, _backgroundBrush, Application.Instance.Themes.SelectedTheme.PrimaryTextColor, null);
            난낸.낿(gr, _sellZone.Bounds, 7, null, _sellZone.IsHovered ? _sellBrush : _secondaryBackBrush, _sellZone.IsHovered ? Application.Instance.Themes.SelectedTheme.SellColor : Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
            난낸.낿(gr, _buyZone.Bounds, 7, null, _buyZone.IsHovered ? _buyBrush : _secondaryBackBrush, _buyZone.IsHovered ? Application.Instance.Themes.SelectedTheme.BuyColor : Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
            // The control row is drawn only while trading is allowed; FindZone uses the same test,
            // so hidden controls cannot be hovered or clicked.
            if (AllowTrading)
            {
                난낸.낿(gr, _quantityZone.Bounds, 5, @string, _quantityZone.IsHovered ? _hoverBrush : _secondaryBackBrush, _quantityZone.IsHovered ? Application.Instance.Themes.SelectedTheme.ActiveTextColor : Application.Instance.Themes.SelectedTheme.SecondaryTextColor, new Pen(Application.Instance.Themes.SelectedTheme.SecondaryBorderColor), false, Utils.StringFormatCenterCenter, regular9F);
                if (SelectedOrderType != null)
                {
                    난낸.낿(gr, _orderTypeZone.Bounds, 5, string2, _orderTypeZone.IsHovered ? _hoverBrush : _secondaryBackBrush, _orderTypeZone.IsHovered ? Application.Instance.Themes.SelectedTheme.ActiveTextColor : Application.Instance.Themes.SelectedTheme.SecondaryTextColor, new Pen(Application.Instance.Themes.SelectedTheme.SecondaryBorderColor), false, Utils.StringFormatCenterCenter, Resources.Fonts.Regular9F);
                    // A price box is shown only for limit and stop orders, because PlaceOrder only
                    // uses Price for those two behaviors.
                    if (SelectedOrderType.Behavior == OrderTypeBehavior.Limit || SelectedOrderType.Behavior == OrderTypeBehavior.Stop)
                    {
                        난낸.낿(gr, _priceZone.Bounds, 5, text, _priceZone.IsHovered ? _hoverBrush : _secondaryBackBrush, _priceZone.IsHovered ? Application.Instance.Themes.SelectedTheme.ActiveTextColor : Application.Instance.Themes.SelectedTheme.SecondaryTextColor, new Pen(Application.Instance.Themes.SelectedTheme.SecondaryBorderColor), false, Utils.StringFormatCenterCenter, Resources.Fonts.Regular9F);
                        난낸.낿(gr, _timeInForceZone.Bounds, 5, text2, _timeInForceZone.IsHovered ? _hoverBrush : _secondaryBackBrush, _timeInForceZone.IsHovered ? Application.Instance.Themes.SelectedTheme.ActiveTextColor : Application.Instance.Themes.SelectedTheme.SecondaryTextColor, new Pen(Application.Instance.Themes.SelectedTheme.SecondaryBorderColor), false, Utils.StringFormatCenterCenter, Resources.Fonts.Regular9F);
                    }
                    else if (SelectedOrderType.Behavior == OrderTypeBehavior.Market)
                    {
                        // Market orders have no price box, so the time-in-force box moves into the
                        // price slot. Its bounds are updated here so that hit-testing matches what
                        // is drawn.
                        _timeInForceZone.Bounds.X = _priceZone.Bounds.X;
                        난낸.낿(gr, _timeInForceZone.Bounds, 5, text2, _timeInForceZone.IsHovered ? _hoverBrush : _secondaryBackBrush, _timeInForceZone.IsHovered ? Application.Instance.Themes.SelectedTheme.ActiveTextColor : Application.Instance.Themes.SelectedTheme.SecondaryTextColor, new Pen(Application.Instance.Themes.SelectedTheme.SecondaryBorderColor), false, Utils.StringFormatCenterCenter, Resources.Fonts.Regular9F);
                    }
                }
            }
            // Captions are aligned toward the outer edges: the left-hand side's caption is
            // near-aligned and the right-hand side's caption is far-aligned, whichever side is on
            // the left.
            gr.DrawString(_sellCaption, font, _sellBrush, _sellCaptionZone.Bounds, IsSwitchSidesEnabled ? Utils.StringFormatNearCenter : Utils.StringFormatFarCenter);
            gr.DrawString(_buyCaption, font, _buyBrush, _buyCaptionZone.Bounds, IsSwitchSidesEnabled ? Utils.StringFormatFarCenter : Utils.StringFormatNearCenter);
            gr.DrawString(s3, font, _textBrush, _spreadZone.Bounds, Utils.StringFormatCenterCenter);
            // The sell button shows the bid and the buy button shows the ask. On hover the text
            // switches to the background color so it stands out against the filled side color.
            gr.DrawString(s, Resources.Fonts.Regular15F, _sellZone.IsHovered ? _sellHoverTextBrush : _textBrush, _sellZone.Bounds, Utils.StringFormatCenterCenter);
            gr.DrawString(s2, Resources.Fonts.Regular15F, _buyZone.IsHovered ? _buyHoverTextBrush : _textBrush, _buyZone.Bounds, Utils.StringFormatCenterCenter);
        }
        catch
        {
        }
    }

    public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
    {
        // Clearing the drag state on every press means a drag can never carry over from an earlier
        // gesture.
        _dragState = QuickOrderEntryDragState.None;
        if (e.Button != NativeMouseButtons.Left || !Visible)
        {
            return base.ProcessMouseDown(e);
        }
        if (_headerZone.Bounds.Contains(((NativeMouseEventArgs)e).Location))
        {
            // Mouse capture is requested so that move events keep arriving even if the cursor
            // leaves the chart during the drag.
            _dragOffset = new Point(((NativeMouseEventArgs)e).Location.X - _headerZone.Bounds.Left, ((NativeMouseEventArgs)e).Location.Y - _headerZone.Bounds.Top);
            _dragState = QuickOrderEntryDragState.Dragging;
            e.NeedMouseCapture = true;
            return true;
        }
        // Presses anywhere on the panel or its control row are consumed so the chart underneath
        // does not react to them.
        if (FullRectangle.Contains(((NativeMouseEventArgs)e).Location))
        {
            return true;
        }
        return base.ProcessMouseDown(e);
    }

    public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
    {
        // The position is recorded before the visibility check so AllowTrackCursor stays current
        // even while the panel is hidden.
        _lastMouseLocation = ((NativeMouseEventArgs)e).Location;
        if (!Visible)
        {
            return false;
        }
        // While dragging, hover tracking is skipped and only the panel position changes; a redraw
        // is needed because the layout is rebuilt in Draw.
        if (_dragState == QuickOrderEntryDragState.Dragging)
        {
            MovePanel(((NativeMouseEventArgs)e).Location);
            e.NeedRedraw = true;
            return true;
        }
        QuickOrderEntryZone zone = FindZone(((NativeMouseEventArgs)e).Location);
        // A redraw is requested only when the hovered zone actually changes, which avoids
        // repainting on every pixel of movement.
        if ((object)zone != (object)_hoveredZone)
        {
            HoveredZone = zone;
            e.NeedRedraw = true;
        }
        if (FullRectangle.Contains(((NativeMouseEventArgs)e).Location))
        {
            return true;
        }
        return base.ProcessMouseMove(e);
    }

    internal override NativeCursors GetCursor(ChartMouseNativeEventArgs a)
    {
        // The move cursor over the header shows that the panel can be dragged from there.
        if (_headerZone.Bounds.Contains(((NativeMouseEventArgs)a).Location))
        {
            return NativeCursors.SizeAll;
        }
        if (FullRectangle.Contains(((NativeMouseEventArgs)a).Location))
        {
            return NativeCursors.Default;
        }
        return base.GetCursor(a);
    }

    public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
    {
        if (e.Button != NativeMouseButtons.Left || !Visible)
        {
            return base.ProcessMouseUp(e);
        }
        // Releasing the left button ends any drag; the click that follows then sees the None
        // state.
        _dragState = QuickOrderEntryDragState.None;
        return base.ProcessMouseUp(e);
    }

    public override bool ProcessMouseClick(ChartMouseNativeEventArgs e)
    {
        if (e.Button != NativeMouseButtons.Left || !Visible)
        {
            return base.ProcessMouseClick(e);
        }
        // The action taken is the one for the zone recorded by the last hover pass; the click
        // location is not tested again here.
        if (_dragState != QuickOrderEntryDragState.Dragging && HoveredZone != null)
        {
            HoveredZone.ClickAction?.Invoke();
        }
        return base.ProcessMouseClick(e);
    }

    public override void ProcessMouseLeave(NativeMouseEventArgs e)
    {
        base.ProcessMouseLeave(e);
        // Clearing the hover stops a zone from staying highlighted after the cursor leaves the
        // chart.
        HoveredZone = null;
    }

    /// <summary>
    /// Clamps the dragged position inside the client area saved by the last Draw. The left and top
    /// edges win when the panel is larger than the area. For example, in a 0–800 area with width
    /// 163, a cursor at X 750 with offset 20 gives 730; since 730 + 163 exceeds 800, X becomes 637.
    /// </summary>
    private void MovePanel(Point location)
    {
        int num = location.X - _dragOffset.X;
        int num2 = location.Y - _dragOffset.Y;
        if (num < _clientBounds.Left)
        {
            num = _clientBounds.Left;
        }
        else if (num + _panelZone.Bounds.Width > _clientBounds.Right)
        {
            num = _clientBounds.Right - _panelZone.Bounds.Width;
        }
        if (num2 < _clientBounds.Top)
        {
            num2 = _clientBounds.Top;
        }
        else if (num2 + _panelZone.Bounds.Height > _clientBounds.Bottom)
        {
            num2 = _clientBounds.Bottom - _panelZone.Bounds.Height;
        }
        _panelX = num;
        _panelY = num2;
    }

    /// <summary>
    /// Returns null whenever trading is not allowed. The order-type and time-in-force boxes respond
    /// only when there is more than one choice. Time in force is tested before price, so in the
    /// market layout, where it sits in the price slot, it wins the overlap.
    /// </summary>
    private QuickOrderEntryZone FindZone(Point location)
    {
        if (AllowTrading && _quantityZone.Bounds.Contains(location))
        {
            return _quantityZone;
        }
        if (AllowTrading && _orderTypes.Count > 1 && _orderTypeZone.Bounds.Contains(location))
        {
            return _orderTypeZone;
        }
        if (AllowTrading && _timeInForces.Count > 1 && _timeInForceZone.Bounds.Contains(location))
        {
            return _timeInForceZone;
        }
        if (AllowTrading && _priceZone.Bounds.Contains(location))
        {
            return _priceZone;
        }
        if (AllowTrading && _buyZone.Bounds.Contains(location))
        {
            return _buyZone;
        }
        if (AllowTrading && _sellZone.Bounds.Contains(location))
        {
            return _sellZone;
        }
        return null;
    }

    /// <summary>
    /// On first use the panel is placed at the bottom of the area and centered horizontally. For
    /// example, in an 800 × 575 area with a 163 × 51 panel, X = (800 - 163) / 2 = 318 and Y = 575 -
    /// 51 = 524.
    /// </summary>
    private Point GetPanelLocation(Size size)
    {
        Rectangle rectangle = _clientBounds;
        if (_panelY == -1)
        {
            _panelY = rectangle.Bottom - size.Height;
        }
        int num = _panelY;
        // Clamping changes only the returned point, not the stored values. If the window shrinks
        // and then grows back, the panel returns to its saved spot.
        if (_panelY > rectangle.Bottom - size.Height)
        {
            num = rectangle.Bottom - size.Height;
        }
        if (_panelX < 0)
        {
            _panelX = (rectangle.Width - size.Width) / 2;
        }
        int num2 = _panelX;
        if (_panelX > rectangle.Right - size.Width)
        {
            num2 = rectangle.Right - size.Width;
        }
        return new Point(num2, num);
    }

    public override void ThemeChanged(bool applyToTable)
    {
        base.ThemeChanged(applyToTable);
        // The brushes Draw uses are created only here, from the selected theme, so the panel
        // follows theme changes.
        _backgroundBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
        _secondaryBackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
        _buyBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.BuyColor);
        _sellBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SellColor);
        _textBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        _buyHoverTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
        _sellHoverTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
        _hoverBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentHoverColor);
    }

    public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
    {
        // The menu appears only over the panel body, not over the control row below it. It offers
        // the show-panel command and the switch-sides command, and both close the menu when
        // clicked.
        if (Visible && _panelZone.Bounds.Contains(e.Location))
        {
            NativeMenuItem nativeMenuItem = new ShowQuickOrderEntryChartCommand(_chart).ToNativeMenuItem(_chart.CommandProcessor, NativeMenuClickType.Close);
            nativeMenuItem.Text = loc._(g.qf.낤냃(), null, g.qf.냤낻());
            NativeMenuItem nativeMenuItem2 = new SwitchSidesQuickOrderEntryChartCommand(_chart).ToNativeMenuItem(_chart.CommandProcessor, NativeMenuClickType.Close);
            nativeMenuItem2.Text = loc._(g.qf.냤냐(), null, g.qf.냤낻());
            return new NativeContextMenu
            {
                Items = new List<NativeMenuItem> { nativeMenuItem, nativeMenuItem2 }
            };
        }
        return base.GetContextMenu(e, chart);
    }

    public override IList<SettingItem> Settings
    {
        get
        {
            // Position and side order are stored as hidden settings so they persist with the chart
            // without appearing in the settings UI.
            IList<SettingItem> list = base.Settings;
            list.Add(new SettingItemInteger(g.qf.냤냝(), _panelX, 0)
            {
                VisibilityMode = VisibilityMode.Hidden
            });
            list.Add(new SettingItemInteger(g.qf.냤냜(), _panelY, 0)
            {
                VisibilityMode = VisibilityMode.Hidden
            });
            list.Add(new SettingItemBoolean(g.qf.냤냻(), IsSwitchSidesEnabled)
            {
                VisibilityMode = VisibilityMode.Hidden
            });
            return list;
        }
        set
        {
            // Items missing from the incoming list leave the current values in place; a restored
            // position is still clamped by GetPanelLocation on the next Draw.
            base.Settings = value;
            SettingItem itemByPath = value.GetItemByPath(g.qf.냤냝());
            if (itemByPath != null)
            {
                _panelX = (int)itemByPath.Value;
            }
            SettingItem itemByPath2 = value.GetItemByPath(g.qf.냤냜());
            if (itemByPath2 != null)
            {
                _panelY = (int)itemByPath2.Value;
            }
            SettingItem itemByPath3 = value.GetItemByPath(g.qf.냤냻());
            if (itemByPath3 != null)
            {
                IsSwitchSidesEnabled = (bool)itemByPath3.Value;
            }
        }
    }

    public override void Localize()
    {
        base.Localize();
        // Captions are re-read so they follow the current language.
        _buyCaption = loc._(g.qf.냤낾(), null, g.qf.냤낻());
        _sellCaption = loc._(g.qf.냤낓(), null, g.qf.냤낻());
    }

    /// <summary>
    /// Returns false without sending anything when there is no symbol or no selected order type;
    /// otherwise returns true, even when sending fails and the exception is logged.
    /// </summary>
    private bool PlaceOrder(Side side)
    {
        if (_currentSymbol == null)
        {
            return false;
        }
        try
        {
            _ = Core.Instance.Connections[_currentSymbol.ConnectionId]?.BusinessObjects?.OrderTypes;
            OrderType selectedOrderType = SelectedOrderType;
            if (selectedOrderType == null)
            {
                return false;
            }
            // The provider supplies the base request for the chosen type, and the panel's own
            // side, type, quantity and time in force then replace the matching fields.
            PlaceOrderRequestParameters placeOrderRequestParameters = _orderParametersProvider.CurrentPlaceOrderParameters(selectedOrderType);
            placeOrderRequestParameters.SendingSource = g.qf.냤냁();
            placeOrderRequestParameters.Side = side;
            placeOrderRequestParameters.OrderTypeId = selectedOrderType.Id;
            placeOrderRequestParameters.Quantity = Quantity;
            placeOrderRequestParameters.TimeInForce = _timeInForce;
            // Limit orders carry Price and stop orders carry TriggerPrice, while market orders
            // carry neither.
            if (selectedOrderType.Behavior == OrderTypeBehavior.Limit)
            {
                placeOrderRequestParameters.Price = Price;
            }
            if (selectedOrderType.Behavior == OrderTypeBehavior.Stop)
            {
                placeOrderRequestParameters.TriggerPrice = Price;
            }
            _orderParametersProvider?.TryPlaceOrder(placeOrderRequestParameters);
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e);
        }
        return true;
    }

    /// <summary>
    /// Works out whether trading is possible for the current symbol and account, rebuilds the
    /// order-type and time-in-force lists, and, when resetValues is true, resets quantity and price
    /// to defaults taken from the symbol.
    /// </summary>
    private void UpdateOrderTypes(bool resetValues = true)
    {
        try
        {
            bool flag = true;
            if (_currentSymbol == null)
            {
                flag = false;
            }
            else
            {
                try
                {
                    // A symbol and an account on different connections block trading, unless the
                    // symbol's connection id matches one specific id.
                    if (CurrentSymbol != null && CurrentAccount != null && CurrentSymbol.ConnectionId != CurrentAccount.ConnectionId && CurrentSymbol.ConnectionId != g.qf.넎냵())
                    {
                        flag = false;
                    }
                    else if (TradingOperations.IsAllowed(TradingOperation.Trading, new TradingOperationParameters
                    {
                        Symbol = CurrentSymbol,
                        Account = CurrentAccount
                    }).Status == TradingOperationStatus.Forbidden)
                    {
                        flag = false;
                    }
                }
                catch
                {
                    flag = false;
                }
            }
            // The list holds at most three entries, in the order market, limit, stop. For each
            // behavior, a specific order type id is preferred, and otherwise the first allowed
            // type with that behavior and Regular usage is taken.
            IEnumerable<OrderType> enumerable = CurrentSymbol?.GetAlowedOrderTypes(OrderTypeUsage.Regular);
            _orderTypes = new List<OrderType>();
            OrderType orderType = enumerable?.FirstOrDefault((OrderType t) => t.Id == g.qf.냕낕() && (t.Usage & OrderTypeUsage.Regular) == OrderTypeUsage.Regular);
            if (orderType == null)
            {
                orderType = enumerable?.FirstOrDefault((OrderType t) => t.Behavior == OrderTypeBehavior.Market && (t.Usage & OrderTypeUsage.Regular) == OrderTypeUsage.Regular);
            }
            if (orderType != null)
            {
                _orderTypes.Add(orderType);
            }
            OrderType orderType2 = enumerable?.FirstOrDefault((OrderType t) => t.Id == g.qf.낒난() && (t.Usage & OrderTypeUsage.Regular) == OrderTypeUsage.Regular);
            if (orderType2 == null)
            {
                orderType2 = enumerable?.FirstOrDefault((OrderType t) => t.Behavior == OrderTypeBehavior.Limit && (t.Usage & OrderTypeUsage.Regular) == OrderTypeUsage.Regular);
            }
            if (orderType2 != null)
            {
                _orderTypes.Add(orderType2);
            }
            OrderType orderType3 = enumerable?.FirstOrDefault((OrderType t) => t.Id == g.qf.낒냣() && (t.Usage & OrderTypeUsage.Regular) == OrderTypeUsage.Regular);
            if (orderType3 == null)
            {
                orderType3 = enumerable?.FirstOrDefault((OrderType t) => t.Behavior == OrderTypeBehavior.Stop && (t.Usage & OrderTypeUsage.Regular) == OrderTypeUsage.Regular);
            }
            if (orderType3 != null)
            {
                _orderTypes.Add(orderType3);
            }
            // With no usable order type, the selection is cleared and trading is disabled.
            // Otherwise the current choice is kept if it is still offered, or the first entry is
            // taken.
            if (_orderTypes.Count == 0)
            {
                SelectedOrderType = null;
                flag = false;
            }
            else if (!_orderTypes.Contains(SelectedOrderType))
            {
                SelectedOrderType = _orderTypes[0];
            }
            // Called explicitly as well, because when the selection does not change, the property
            // setter never runs.
            UpdateTimeInForces();
            _tradingAllowed = flag;
            if (resetValues)
            {
                if (CurrentSymbol != null)
                {
                    // Quantity restarts at the symbol's minimum lot, and price at the bid, then
                    // the last price, then NaN. A NaN price is filled in later by Draw.
                    Quantity = CurrentSymbol.MinLot;
                }
                else
                {
                    Quantity = 1.0;
                }
                if (CurrentSymbol != null && !CurrentSymbol.Bid.IsNanOrDefault())
                {
                    Price = CurrentSymbol.Bid;
                }
                else if (CurrentSymbol != null && !CurrentSymbol.Last.IsNanOrDefault())
                {
                    Price = CurrentSymbol.Last;
                }
                else
                {
                    Price = double.NaN;
                }
            }
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e);
            // After a failure the lists are emptied and trading is disabled, so the control row is
            // neither drawn nor hit-tested.
            _tradingAllowed = false;
            _orderTypes = new List<OrderType>();
            _timeInForces = new List<TimeInForce>();
        }
    }

    /// <summary>
    /// Takes the selected type's allowed time-in-force values minus BuyMinus and SellPlus; a null
    /// list counts as empty. With nothing left, the value becomes Unknown, which Draw shows as
    /// blank. Otherwise the current value is kept if it is still allowed, or the first one is
    /// taken.
    /// </summary>
    private void UpdateTimeInForces()
    {
        if ((object)_currentSymbol != null && SelectedOrderType != null)
        {
            _timeInForces = new List<TimeInForce>(SelectedOrderType.AllowedTifs?.Except(new TimeInForce[2]
            {
                TimeInForce.BuyMinus,
                TimeInForce.SellPlus
            }) ?? Enumerable.Empty<TimeInForce>());
        }
        else
        {
            _timeInForces = new List<TimeInForce>();
        }
        if (_timeInForces.Count == 0)
        {
            _timeInForce = TimeInForce.Unknown;
        }
        else if (!_timeInForces.Contains(_timeInForce))
        {
            _timeInForce = _timeInForces[0];
        }
    }

    private void ShowQuantityEditor()
    {
        Point location = _panelZone.Bounds.Location;
        if ((object)_chart != null)
        {
            // The panel position is in chart coordinates, but the editor plugin is placed on
            // screen, so the point is converted first.
            location = _chart.PointToScreen(location.X, location.Y);
        }
        location.Y += 80;
        location.X += 5;
        SettingItemDouble settingItemDouble = new SettingItemDouble(g.qf.넎냚(), Quantity)
        {
            UseTradingNumeric = true
        };
        // When quantities are not shown in lots, limits and value are scaled by the lot size into
        // units. For example, a MinLot of 0.01 with a LotSize of 100000 gives a minimum of 1000.
        // Decimal arithmetic keeps these products from gaining binary rounding noise.
        decimal d = (Application.Instance.NeedDisplayQuantityInLots(_currentSymbol.SymbolType) ? decimal.One : (decimal)_currentSymbol.LotSize);
        settingItemDouble.Minimum = (double)((decimal)_currentSymbol.MinLot * d);
        settingItemDouble.Maximum = (double)((decimal)_currentSymbol.MaxLot * d);
        settingItemDouble.Increment = (double)(Application.Instance.NeedDisplayQuantityInLots(_currentSymbol.SymbolType) ? ((decimal)_currentSymbol.LotStep) : ((decimal)_currentSymbol.NotionalValueStep));
        // The number of decimal places follows the precision of the step, so a step of 0.01 shows
        // two decimals.
        settingItemDouble.DecimalPlaces = CoreMath.GetValuePrecision((decimal)settingItemDouble.Increment);
        settingItemDouble.Value = (double)(decimal)(Quantity * (double)d);
        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = g.qf.넎냇(),
            Parameters = new PluginParameters().Add(g.qf.너냃(), new Size(110, 30)).Add(g.qf.낡(), location)
                .Add(g.qf.낽(), settingItemDouble)
                .Add(g.qf.낒냑(), new Action<object>(OnQuantityChanged))
        });
    }

    private void ShowOrderTypeMenu()
    {
        List<NativeMenuItem> list = new List<NativeMenuItem>();
        foreach (OrderType item2 in _orderTypes)
        {
            // Each menu item captures its own loop variable. Choosing one goes through the
            // SelectedOrderType setter, so the time-in-force list is refreshed as well.
            list.Add(new NativeMenuItem
            {
                Text = item2.Name,
                Action = delegate
                {
                    SelectedOrderType = item2;
                }
            });
        }
        NativeContextMenu parameters = new NativeContextMenu
        {
            MenuType = ContextMenuType.Text,
            Items = list
        };
        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = g.qf.낲(),
            Parameters = new PluginParameters(g.qf.낽(), parameters).Add(g.qf.낡(), parameters.Position)
        });
    }

    private void ShowPriceEditor()
    {
        // Opens only for limit or stop orders. With no selected type, every comparison is true, so
        // the editor stays closed.
        if (!(SelectedOrderType?.Behavior != OrderTypeBehavior.Limit && SelectedOrderType?.Behavior != OrderTypeBehavior.Stop))
        {
            Point location = _priceZone.Bounds.Location;
            if ((object)_chart != null)
            {
                location = _chart.PointToScreen(location.X, location.Y);
            }
            location.Y += 22;
            SettingItemDouble settingItemDouble = new SettingItemDouble(g.qf.냣냩(), Price)
            {
                UseTradingNumeric = true
            };
            // Tick size and precision come from the variable tick that applies at the current
            // price, so the minimum and step are exactly one tick. When the tick has no precision
            // of its own, the symbol's precision is used.
            VariableTick variableTick = CurrentSymbol!.FindVariableTick(Price);
            decimal tickSize = (decimal)variableTick.TickSize;
            int precision = variableTick.Precision ?? CurrentSymbol.Precision;
            settingItemDouble.Minimum = (double)tickSize;
            settingItemDouble.Maximum = 2147483647.0;
            settingItemDouble.Increment = (double)tickSize;
            settingItemDouble.DecimalPlaces = precision;
            settingItemDouble.Value = Price;
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = g.qf.넎냇(),
                Parameters = new PluginParameters().Add(g.qf.너냃(), new Size(110, 30)).Add(g.qf.낡(), location)
                    .Add(g.qf.낽(), settingItemDouble)
                    .Add(g.qf.낒냑(), new Action<object>(OnPriceChanged))
            });
        }
    }

    private void ShowTimeInForceMenu()
    {
        // Opens for limit, stop and market types, and stays closed when no type is selected.
        if (!(SelectedOrderType?.Behavior != OrderTypeBehavior.Limit && SelectedOrderType?.Behavior != OrderTypeBehavior.Stop && SelectedOrderType?.Behavior != OrderTypeBehavior.Market))
        {
            List<NativeMenuItem> list = new List<NativeMenuItem>();
            foreach (TimeInForce item2 in _timeInForces)
            {
                list.Add(new NativeMenuItem
                {
                    Text = item2.ToString(),
                    Action = delegate
                    {
                        // Only the field is set, because changing the time in force does not
                        // affect any other list.
                        _timeInForce = item2;
                    }
                });
            }
            NativeContextMenu parameters = new NativeContextMenu
            {
                MenuType = ContextMenuType.Text,
                Items = list
            };
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = g.qf.낲(),
                Parameters = new PluginParameters(g.qf.낽(), parameters).Add(g.qf.낡(), parameters.Position)
            });
        }
    }

    /// <summary>
    /// Refreshes the cached platform status, then recomputes the order types without resetting, so
    /// a status change keeps the user's quantity and price.
    /// </summary>
    public void UpdateTradingStatus()
    {
        _tradingStatus = Core.Instance.TradingStatus;
        UpdateOrderTypes(false);
    }

    private void OnBuyClick()
    {
        PlaceOrder(Side.Buy);
    }

    private void OnSellClick()
    {
        PlaceOrder(Side.Sell);
    }

    private void OnQuantityClick()
    {
        ShowQuantityEditor();
    }

    private void OnOrderTypeClick()
    {
        ShowOrderTypeMenu();
    }

    private void OnPriceClick()
    {
        ShowPriceEditor();
    }

    private void OnTimeInForceClick()
    {
        ShowTimeInForceMenu();
    }

    /// <summary>
    /// Values that are not doubles are ignored. Otherwise the value is stored back in lots: when it
    /// was entered in units, it is divided by the lot size, so 25000 with a lot size of 100000
    /// becomes 0.25.
    /// </summary>
    private void OnQuantityChanged(object value)
    {
        if (value is double)
        {
            double num = (double)value;
            Quantity = (Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol!.SymbolType) ? num : (num / CurrentSymbol.LotSize));
        }
    }

    /// <summary>
    /// The price editor already enforces the tick-based minimum and step, so the value is stored as
    /// given.
    /// </summary>
    private void OnPriceChanged(object value)
    {
        if (value is double)
        {
            double num = (double)value;
            Price = num;
        }
    }
}
