/*
 * Renders the current account's orders, bracket orders, positions and executed trades for the
 * chart's symbol as interactive tool views, and turns mouse clicks into order requests in quick
 * order entry mode. A ChartTradingToolsDataProvider supplies orders, positions and loaded trades.
 * RepopulateTools rebuilds the whole tools list from it when the symbol or account changes, while
 * AddOrder, AddPosition, AddNewTrade and the Remove methods patch the list one object at a time.
 * Draw paints a loading badge, lines joining trades of one position and the quick buy/sell buttons
 * at the cursor; DrawAllTools stacks tools whose screen rows collide, folds collapsed stacks into
 * summary plates and links orders that share a group id. Mouse handlers store the last move and
 * press points that Draw and ProcessMouseClick read back, and the groups kept from the last
 * DrawAllTools pass are what mouse-down and AllowTrackCursor hit-test.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.LocalOrders;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using Strings = TradingPlatform.PresentationLayer.Plugins.Strings;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using Utils = TradingPlatform.BusinessLayer.Utils;
using DrawingHelpers;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// Trading Tools Renderer. Display orders and positions on chart and also allow user to interact with the trading.
/// </summary>  
public sealed partial class ChartTradingToolsRenderer : ChartToolRenderer, ICurrentAccount, IChartTradingObjectsCache, IChartTradingToolsFontsProvider
{
    private const int TRADE_OFFSET = 5;
    private const int ORDER_OFFSET = 12;
    private const int ORDER_OFFSET_INCLUSIVE = 18;
    /// <summary>
    /// Vertical distance in pixels from the cursor up to the top edge of the quick order entry
    /// plates drawn by Draw and DrawOCOButtonOnChart.
    /// </summary>
    private const int POSITION_OFFSET = 24;
    private const string NEW_PLACE_ORDER_CONFIRM_KEY = "ConfirmOrderPlacement";

    /// <summary>
    /// The four style objects are created once in the constructor and handed by reference to every
    /// tool view of their kind; the Show* and PnLType properties read and write them directly.
    /// </summary>
    internal readonly TradeStyle positionTradeStyle;
    internal readonly OrderTradeStyle orderTradeStyle;
    private readonly BracketsTradingToolStyle bracketsTradingToolStyle;
    private readonly UserTradeTradingToolStyle userTradeTradingToolStyle;
    /// <summary>
    /// Supplies the current order entry parameters and places orders; it is passed into every
    /// order, bracket and position view this renderer creates.
    /// </summary>
    internal readonly IGetOrderParameters chartPanelContext;
    /// <summary>
    /// Whether trading interaction is disabled.
    /// </summary>
    public bool NotTradingContext = false;

    /// <summary>
    /// Backing field for CurrentAccount; assign through the property so the data provider follows
    /// the account.
    /// </summary>
    private Account selectedAccount;
    public bool ShowingOE = false;
    /// <summary>
    /// Whether OCO mode is enabled.
    /// </summary>
    public bool IsOCOMode;
    private bool mouseTradeEnabled = false;
    private bool reduceOnlyMode;
    /// <summary>
    /// When true, a quick-entry click hands the order to the confirmation plugin instead of placing
    /// it directly; restored from the QuickOE setting.
    /// </summary>
    public bool ShowOEPanel;
    /// <summary>
    /// Created in the constructor with this renderer as owner. Its Instrument and Account follow
    /// CurrentSymbol and CurrentAccount, and RepopulateTools does nothing until it reports IsReady.
    /// </summary>
    private readonly ChartTradingToolsDataProvider dataProvider;
    private TradingToolsAlignment alignment;
    private string _activeTradeSelectionId;
    /// <summary>
    /// Last mouse location seen by ProcessMouseMove. Draw places the quick order plates around it
    /// and reads the hovered price from its Y, and click handling requires it to lie inside the
    /// clicked window.
    /// </summary>
    private Point latestMouseMovePoint;
    private Font textFont;
    private Font glyphFont;
    private Font hoverGlyphFont;
    /// <summary>
    /// Press location stored by ProcessMouseDown for left and right buttons; a click only places an
    /// order when it lies within 5 pixels of this point on each axis, so a drag never turns into an
    /// order.
    /// </summary>
    private Point lastMouseDownLocationWhenPressed;
    /// <summary>
    /// Parameters of the last quick-entry click that passed validation; UpdateCachedPluginID passes
    /// them to the confirmation plugin once that plugin is available.
    /// </summary>
    private PlaceOrderRequestParameters latestClickPlaceOrderParameters;
    /// <summary>
    /// ID of the confirmation plugin opened earlier. While set, the next click asks for that plugin
    /// by ID instead of opening a new one; a null plugin in the callback clears it.
    /// </summary>
    private string _newPlaceOrderConfirmId;
    /// <summary>
    /// Localized prefix of the loading badge text, refreshed by Localize.
    /// </summary>
    private string _leftLoadingInfoText;
    /// <summary>
    /// Full loading badge text, rebuilt on each progress report; Draw measures and paints it only
    /// while historical trades are loading.
    /// </summary>
    private string _loadingInfoText;
    /// <summary>
    /// Height stays fixed at 20 pixels; Draw recomputes X, Y and Width on every frame from the
    /// window rectangle and the measured text.
    /// </summary>
    private Rectangle loadingInfoBackgroundRectangle = new Rectangle { Height = 20 };
    /// <summary>
    /// The badge font and both badge brushes are created in ThemeChanged, not in the constructor,
    /// so that method must have run before a trade load shows the badge.
    /// </summary>
    private Font loadingInfoFont;
    private Brush loadingInfoBackgroundBrush;
    private Brush loadingInfoTextBrush;
    /// <summary>
    /// Near horizontal and centered vertical alignment, shared by the loading badge text and all
    /// group summary text.
    /// </summary>
    private readonly StringFormat infoStringFormat;
    /// <summary>
    /// Passed to the data provider's historical trade load; its ProgressChanged handler rewrites
    /// the badge text. Progress&lt;T&gt; raises the event on the synchronization context captured
    /// when it was constructed.
    /// </summary>
    private readonly Progress<float> loadHistoricalTradesProgressIndicator;
    /// <summary>
    /// Groups built by the most recent DrawAllTools pass that reached its end; mouse-down and
    /// AllowTrackCursor hit-test their plate rectangles, so they match the last painted frame. Null
    /// until such a pass has run.
    /// </summary>
    private List<GroupedToolsRenderer> groupedToolsRenderers;
    /// <summary>
    /// Group summary font, pens and brushes are all created in ThemeChanged and used only by the
    /// collapsed-group plate drawing.
    /// </summary>
    private Font GroupedSummInfoBackgroundFont;
    private SolidBrush GroupedSummInfoItemBackgroundBrush;
    private Pen groupedToolsDrawPen;
    private Pen highlightedToolsBorderDrawPen;
    private Pen separatedToolsDrawPen;
    private Brush GroupedSummInfoTextBrush;
    private Brush GroupedSummInfoActiveBuyBrush;
    private Brush GroupedSummInfoActiveSellBrush;
    private Brush GroupedSummInfoBackgroundBrush;
    /// <summary>
    /// Both dictionaries are shared by every UserTradeTradingToolView made in CreateUserTradeView;
    /// this class only passes them on and never reads them itself.
    /// </summary>
    private Dictionary<int, List<UserTradeTradingToolView>> groupedMarkers = new Dictionary<int, List<UserTradeTradingToolView>>();
    private Dictionary<int, List<UserTradeTradingToolView>> deselectedGroupedMarkers = new Dictionary<int, List<UserTradeTradingToolView>>();
    /// <summary>
    /// Horizontal padding in pixels inserted before, between and after the parts of each group
    /// summary item by DrawInfoPattern and DrawColoredInfoBytool.
    /// </summary>
    private int justificationWidth = 4;
    /// <summary>
    /// Extra gap in pixels after each summary item before the next item starts.
    /// </summary>
    private int justificationWidthLeft = 3;
    #region Public API
    /// <summary>
    /// Current symbol for trading.
    /// </summary>
    public override Symbol CurrentSymbol
    {
        get { return base.CurrentSymbol; } 
        // Setting the symbol points the data provider at it and then rebuilds every tool view from
        // scratch.
        set
        {
            base.CurrentSymbol = value;
            dataProvider.Instrument = value;
            RepopulateTools();
        }
    }
    /// <summary>
    /// Current trading account.
    /// </summary>
    public Account CurrentAccount
    {
        get => selectedAccount;
        set
        {
            selectedAccount = value;
            dataProvider.Account = value;
            RepopulateTools();
            if (ShowTrades)
            {
                RefreshTrades();
            }
        }
    }
    /// <summary>
    /// Whether mouse trading is enabled.
    /// </summary>
    public bool MouseTradeEnabled
    {
        get { return mouseTradeEnabled; }
        set
        {
            mouseTradeEnabled = value;
            if (!mouseTradeEnabled)
            {
                ResetQuickOE();
            }
        }
    }
    /// <summary>
    /// Whether quick order entry mode is enabled. Mode is enabled when trading is active (<see cref="NotTradingContext"/> == false, <see cref="MouseTradeEnabled"/> == true), chart is not loading now, the hovered tool is not in light state and the info window is not hovered.
    /// </summary>
    public bool QuickOEMode
    {
        get
        {
            // True unless a tool is hovered whose right-click tracker is in light state; such a
            // hover turns quick order entry off, as do a loading chart and a hovered info window.
            var noHoverTools = HoverTool == null || HoverTool.RightClickTracker == null || !HoverTool.RightClickTracker.IsLight;
            return (!NotTradingContext && MouseTradeEnabled) && noHoverTools && !Chart.LoadingNow && !Chart.InfoWindowRenderer.IsMouseIn;
        }
    }
    /// <summary>
    /// Whether reduce only mode is enabled.
    /// </summary>
    public bool ReduceOnlyMode
    {
        get => reduceOnlyMode;
        set => reduceOnlyMode = value;
    }
    /// <summary>
    /// Whether orders rendering enabled.
    /// </summary>
    public bool ShowOrders
    {
        get => orderTradeStyle.Visible;
        set => orderTradeStyle.Visible = value;
    }
    /// <summary>
    /// Whether positions rendering enabled.
    /// </summary>
    public bool ShowPositions
    {
        get => positionTradeStyle.Visible;
        set => positionTradeStyle.Visible = value;
    }
    /// <summary>
    /// Whether take profit tool rendering enabled.
    /// </summary>
    public bool ShowTakeProfit
    {
        get => bracketsTradingToolStyle.TakeProfit.Visible;
        set => bracketsTradingToolStyle.TakeProfit.Visible = value;
    }
    /// <summary>
    /// Whether stop loss tool rendering enabled.
    /// </summary>
    public bool ShowStopLoss
    {
        get => bracketsTradingToolStyle.StopLoss.Visible;
        set => bracketsTradingToolStyle.StopLoss.Visible = value;
    }
    /// <summary>
    /// Whether trades rendering enabled.
    /// </summary>
    public bool ShowTrades
    {
        get => userTradeTradingToolStyle.Visible;
        set
        {
            // The early return keeps repeated assignments of the same value from starting another
            // trade load.
            if (userTradeTradingToolStyle.Visible == value) return;
            userTradeTradingToolStyle.Visible = value;
            // Turning display on requests trades for the current bar range; turning it off only
            // hides the style and leaves loaded trades in place.
            if (value)
            {
                RefreshTrades();
            }
        }
    }
    /// <summary>
    /// PnL type to be displayed for positions.
    /// </summary>
    public ChartTradingToolsRendererPnlType PnLType
    {
        get => positionTradeStyle.PnLType;
        set => positionTradeStyle.PnLType = value;
    }
    /// <summary>
    /// Whether continuing multiple placement in QuickOE mode is enabled.
    /// </summary>
    public bool ContinuousMultiplePlacementMode
    {
        get => continuousMultiplePlacementMode;
        set => continuousMultiplePlacementMode = value;
    }
    /// <summary>
    /// Whether executions rendering is on.
    /// </summary>
    public bool ShowTradeBillets
    {
        get => userTradeTradingToolStyle.ShowTradeBillets;
        set => userTradeTradingToolStyle.ShowTradeBillets = value;
    }
    private bool continuousMultiplePlacementMode;
    /// <summary>
    /// Icon fonts keyed by the smallest text size each serves; the TextFont setter picks the entry
    /// with the largest key that does not exceed the text size.
    /// </summary>
    private readonly Dictionary<int, Font> fonts = new Dictionary<int, Font>()
    {
        {
            10, new Font(Resources.Fonts.IconsFont12.FontFamily, 12, GraphicsUnit.Pixel)
        },
        {
            15, new Font(Resources.Fonts.IconsFont12.FontFamily, 17, GraphicsUnit.Pixel)
        },
        {
            20, new Font(Resources.Fonts.IconsFont12.FontFamily, 22, GraphicsUnit.Pixel)
        }
    };

    public string ActiveSelectionTrade
    {
        get => _activeTradeSelectionId;
        set => _activeTradeSelectionId = value;
    }

    /// <summary>
    /// &gt; Alignment of trading tools elements &lt;br/&gt;&lt;br/&gt;
    /// Note: currently applied only for grouping purposes.
    /// <para>
    /// Default:
    /// <see cref="TradingToolsAlignment.Left"/>
    /// </para>
    /// </summary>
    public TradingToolsAlignment TradingToolsAlignment
    {
        get => alignment;
        set => alignment = value;
    }

    /// <summary>
    /// How overlapping trading tools are grouped on the screen.
    /// <para>
    /// Default:
    /// <see cref="TradingToolsGroupingMode.Offset"/>
    /// </para>
    /// </summary>
    public TradingToolsGroupingMode TradingToolsGroupingMode
    {
        get => groupingMode;
        set => groupingMode = value;
    }
    /// <summary>
    /// Font used for tools text rendering.
    /// </summary>
    public Font TextFont
    {
        get => textFont;
        private set
        {
            textFont = value;
            // Picks the largest key not above the text size, falling back to the smallest key:
            // size 10 gives key 10 (12 px glyphs), 18 gives 15 (17 px), 25 gives 20 (22 px), and 8
            // has no key at or below it, so DefaultIfEmpty supplies 10.
            var fontSize = fonts.Keys.Where(keyFont => keyFont <= textFont.Size).DefaultIfEmpty(fonts.Keys.Min()).Max();
            GlyphFont = fonts[fontSize];
        }
    }
    /// <summary>
    /// Font used for glyph rendering.
    /// </summary>
    public Font GlyphFont
    {
        get { return glyphFont; }
        private set { glyphFont = value; }
    }
    /// <summary>
    /// Font used for glyph rendering if tool is in hover state.
    /// </summary>
    public Font HoverGlyphFont
    {
        get { return hoverGlyphFont; }
        private set { hoverGlyphFont = value; }
    }
    private TradingToolsGroupingMode groupingMode = TradingToolsGroupingMode.Offset;
    #endregion Public API
    /// <summary/>
    /// <param name="сhartPanelContext">Trading helper for chart trading tools renderer works.</param>
    /// <param name="chart"></param>
    /// <param name="newToolRenderer"></param>
    /// <param name="modifierKeys"></param>
    public ChartTradingToolsRenderer(IGetOrderParameters сhartPanelContext, Chart chart, ChartNewToolRenderer newToolRenderer, IModifierKeys modifierKeys) : base(-1, chart, null, newToolRenderer, modifierKeys)
    {
        // Styles are built first because the Show* and PnLType assignments at the end of the
        // constructor forward straight into them.
        positionTradeStyle = new TradeStyle(this);
        orderTradeStyle = new OrderTradeStyle(this, Strings.OrderTradeStyleName);
        bracketsTradingToolStyle = new BracketsTradingToolStyle(this);
        userTradeTradingToolStyle = new UserTradeTradingToolStyle(this);
        // Trade loading is tied to the trade style's visibility notifications through
        // OnShowTradesChanged; Dispose removes this handler again.
        userTradeTradingToolStyle.AddVisibleChangedHandler(OnShowTradesChanged);
        userTradeTradingToolStyle.IsBackground = false;
        chartPanelContext = сhartPanelContext;
        // Base tool drawing runs without antialiasing; the trade connection lines in Draw switch
        // it on only for their own path and restore it afterwards.
        UseAntialiasForDrawing = false;

        // Resubscribe is called only after the progress reporter, string format and fonts exist,
        // so anything the provider triggers finds them in place.
        dataProvider = new ChartTradingToolsDataProvider(this);
        // Each finished history load re-requests trades when they are shown, because RefreshTrades
        // derives its time range from the loaded bars.
        Chart.LoadHistoryNewFinished += OnLoadHistoryFinished;
        loadHistoricalTradesProgressIndicator = new Progress<float>();
        loadHistoricalTradesProgressIndicator.ProgressChanged += OnTradesLoadingProgress;
        loadingInfoBackgroundRectangle = new Rectangle { Height = 20 };

        infoStringFormat = new StringFormat() { Alignment = StringAlignment.Near, LineAlignment = StringAlignment.Center };
        // Assigning through the property also selects the matching glyph font from the fonts
        // table.
        TextFont = new Font(CurrentTheme.FontFamily, 10, GraphicsUnit.Pixel);
        dataProvider.Resubscribe();

        PnLType = ChartTradingToolsRendererPnlType.Currency;

        ShowPositions = true;
        ShowOrders = true;
        ShowStopLoss = true;
        ShowTakeProfit = true;
        // Trades start hidden and assigning false never calls RefreshTrades, so constructing the
        // renderer starts no historical trade load.
        ShowTrades = false;
    }
    public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
    {
        // The cast expects advParams to be a ChartRendererDrawingAdvancedParams; without a cash
        // item price series nothing at all is drawn.
        var param = (ChartRendererDrawingAdvancedParams)advParams;
        var priceSeries = param.MainPriceRenderer.Series as ChartCashItemSeries;
        if (priceSeries == null)
            return;

        // The pass type comes from the Tag dictionary; a call that carries no pass type draws
        // nothing.
        if (!param.Tag.TryGetValue(ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType, out var currentParamValue))
            return;

        // The trade style is created with IsBackground false, so BackgroundOver passes return here
        // before any drawing.
        if ((ChartToolRendererDrawingType)currentParamValue == ChartToolRendererDrawingType.BackgroundOver && !userTradeTradingToolStyle.IsBackground) return;

        // The badge sits 10 px in from the window's left edge with its top 29 px above the bottom;
        // its width is the measured text plus 5 px, and the text is then drawn 5 px further right
        // inside it.
        if (dataProvider.IsHistoricalTradesLoading)
        {
            loadingInfoBackgroundRectangle.X = window.ClientRectangle.X + 10;
            loadingInfoBackgroundRectangle.Y = window.ClientRectangle.Bottom - 29;
            loadingInfoBackgroundRectangle.Width = (int)gr.MeasureString(_loadingInfoText, loadingInfoFont).Width + 5;
            gr.DrawRoundedRectangle(loadingInfoBackgroundRectangle, 9, string.Empty, loadingInfoBackgroundBrush, default(Color), null, false, null, loadingInfoFont, false, false, 2);
            loadingInfoBackgroundRectangle.X += 5;
            gr.DrawString(_loadingInfoText, loadingInfoFont, loadingInfoTextBrush, loadingInfoBackgroundRectangle, infoStringFormat);
        }

        // Trade lines and quick order plates are painted after the base pass, so they appear over
        // the tools.
        base.Draw(gr, window, windowsContainer, advParams);
        try
        {
            // Clipping keeps connection lines inside the window's client area; the finally block
            // always removes the clip again.
            gr.SetClip(window.ClientRectangle);

            // userTradeTradingToolStyle
            if (ShowTrades)
            {
                // Active trade markers are bucketed by position id; trades with a null position id
                // are put under the empty-string key and joined as one chain.
                Dictionary<string, List<GroupedUserModifyLine>> dictByPositionId = new();
                foreach (var t in tools)
                {
                    var tool = t as UserTradeTradingToolView;
                    if (tool is not { Active: true })
                        continue;
                    var trade = tool.Trade;
                    var pid = trade.PositionId ?? string.Empty;
                    if (!dictByPositionId.TryGetValue(pid, out var positionLineGroup))
                    {
                        dictByPositionId[pid] = positionLineGroup = new();
                    }
                    var point = new GroupedUserModifyLine()
                    {
                        point1X = tool.ScreenX,
                        point1Y = tool.ScreenY,
                        positionId = pid,
                        Side = trade.Side,
                        DateTime = trade.DateTime,
                        IsActive = tool.SelectionTracker.CurrentState == SelectionState.Selected,
                        ParentTool = tool
                    };
                    positionLineGroup.Add(point);
                }

                if (!userTradeTradingToolStyle.IsLineHidden)
                {
                    var oldSmoothingMode = gr.SmoothingMode;
                    gr.SmoothingMode = SmoothingMode.AntiAlias;
                    foreach (var positionAndPoints in dictByPositionId)
                    {
                        var points = positionAndPoints.Value;
                        // A chain needs at least two trades, and is skipped when every one of its
                        // markers is collapsed.
                        if (points.Count <= 1) continue;
                        if (!points.Any(t => !t.ParentTool.Collapsed)) continue;

                        // Sorting by trade time makes the path follow execution order: three
                        // trades give two segments, first to second and second to third.
                        points.Sort(GroupedUserModifyLineSortComparer.Instance);
                        int point1X = points[0].point1X - 1;
                        int point1Y = points[0].point1Y;
                        var pathStops = new GraphicsPath();
                        for (int i = 1; i < points.Count; i++)
                        {
                            pathStops.AddLine(point1X, point1Y, points[i].point1X, points[i].point1Y);
                            point1X = points[i].point1X;
                            point1Y = points[i].point1Y;
                        }

                        gr.DrawPath(userTradeTradingToolStyle.LinePen, pathStops);
                    }
                    gr.SmoothingMode = oldSmoothingMode;
                }
            }
        }
        catch
        {
        }
        finally
        {
            gr.ResetClip();
        }

        #region QuickOEMode

        // Quick order plates appear only while the cursor, as last seen by ProcessMouseMove, is
        // inside this window and the chart reports the mouse inside it.
        if (QuickOEMode)
        {
            if (window.ClientRectangle.Contains(latestMouseMovePoint) && param.EvnorixChart.MouseIn)
            {
                try
                {
                    double newPrice = 0;
                    // The cursor's Y becomes a data value and, for relative or log series, is
                    // reverted to a price before tick rounding; if the data type matches no case,
                    // newPrice stays 0.
                    switch ((ChartCashItemSeriesDataType)(priceSeries.settings?.DataType ?? 0))
                    {
                        case ChartCashItemSeriesDataType.Absolute:
                            newPrice = CurrentSymbol.RoundPriceToTickSize(window.PointsConverter.GetDataY(latestMouseMovePoint.Y), double.NaN);
                            break;
                        case ChartCashItemSeriesDataType.Relative:
                            newPrice = CurrentSymbol.RoundPriceToTickSize(priceSeries.settings.relativeDataConverter.Revert(window.PointsConverter.GetDataY(latestMouseMovePoint.Y)), double.NaN);
                            break;
                        case ChartCashItemSeriesDataType.Log:
                            newPrice = CurrentSymbol.RoundPriceToTickSize(priceSeries.settings.logDataConverter.Revert(window.PointsConverter.GetDataY(latestMouseMovePoint.Y)), double.NaN);
                            break;
                    }

                    // The hovered price relative to bid and ask decides which order types the two
                    // plates offer; with no usable quote one centred plate is drawn and the method
                    // returns early.
                    var ocoPos = GetOCOMouseClickPosition(newPrice);
                    if (ocoPos == OCOMouseClickPosition.NoQuote)
                    {
                        string buttonText = loc._(Strings.QuickOE.NoQuotes);
                        var buttonWidth = (int)Math.Max(gr.MeasureString(buttonText, TradingToolViewBase.tradeFont).Width + 10, 50);
                        // The plate is at least 50 px wide and 16 px tall, centred horizontally on
                        // the cursor with its top 24 px above it.
                        var leftButtonRectangle = new Rectangle(latestMouseMovePoint.X - (buttonWidth / 2), latestMouseMovePoint.Y - POSITION_OFFSET, buttonWidth, 16);

                        gr.FillRectangle(orderTradeStyle.SellPlateStyle.Brush, leftButtonRectangle);
                        gr.DrawString(buttonText, TradingToolViewBase.tradeFont, new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor), leftButtonRectangle, Utils.StringFormatCenterCenter);

                        return;
                    }
                    // The quantity shown on the plates comes from the entry parameters requested
                    // with no order type, formatted in lots when the application shows this symbol
                    // type that way.
                    var parameters = chartPanelContext.CurrentPlaceOrderParameters(null);
                    var formattedQuantity = CurrentSymbol.FormatQuantity(parameters.Quantity, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType));

                    // Drawn once for each side of the cursor; each call resolves its own mouse
                    // button and order type.
                    DrawOCOButtonOnChart(gr, true, ocoPos, formattedQuantity);
                    DrawOCOButtonOnChart(gr, false, ocoPos, formattedQuantity);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }
        #endregion
    }

    /// <summary>
    /// Draws one quick order plate beside the cursor: the left plate ends 10 px left of it and the
    /// right plate starts 10 px right of it, both 24 px above. Without swapped system buttons the
    /// left plate stands for the left mouse button and buy, the right plate for the right button
    /// and sell; swapping reverses this. The button and quote position pick the order type, and
    /// when the connection offers no matching type nothing is drawn.
    /// </summary>
    private void DrawOCOButtonOnChart(Graphics gr, bool isLeftButton, OCOMouseClickPosition ocoPos, string formattedQuantity)
    {
        bool swapButtons = Application.Instance.Environment.SystemParameters.SwapButtons;
        bool useButtonLogic = (swapButtons && isLeftButton) || (!swapButtons && !isLeftButton);
        var orderType = getOrderTypeByMouseButton(useButtonLogic ? NativeMouseButtons.Right : NativeMouseButtons.Left, ocoPos, CurrentSymbol.ConnectionId);
        if (orderType == null)
        {
            return;
        }
        string buttonText = useButtonLogic ? loc._(string.Format(loc._(Strings.QuickOE.SellButtonText), formattedQuantity, orderType.Name)) : loc._(string.Format(loc._(Strings.QuickOE.BuyButtonText), formattedQuantity, orderType.Name));
        var buttonWidth = (int)Math.Max(gr.MeasureString(buttonText, TradingToolViewBase.tradeFont).Width + 10, 50);
        int xOffset = isLeftButton ? latestMouseMovePoint.X - buttonWidth - 10 : latestMouseMovePoint.X + 10;
        var leftButtonRectangle = new Rectangle(xOffset, latestMouseMovePoint.Y - POSITION_OFFSET, buttonWidth, 16);
        var leftButtonBrush = useButtonLogic ? orderTradeStyle.SellPlateStyle.Brush : orderTradeStyle.BuyPlateStyle.Brush;
        var leftButtonTextBrush = useButtonLogic ? orderTradeStyle.SellPlateTextStyle.Brush : orderTradeStyle.BuyPlateTextStyle.Brush;
        gr.FillRectangle(leftButtonBrush, leftButtonRectangle);
        gr.DrawString(buttonText, TradingToolViewBase.tradeFont, leftButtonTextBrush, leftButtonRectangle, Utils.StringFormatCenterCenter);
    }

    /// <summary>
    /// Reports the lowest and highest price among tools the chart can show, then maps both into the
    /// series' relative or log space. Position views are left out while ShowPositions is off, order
    /// and bracket views while ShowOrders is off, and inactive trade markers always; types are
    /// compared exactly, so subclasses are not filtered. With no qualifying tool min stays
    /// double.MaxValue and max double.MinValue, and true is still returned.
    /// </summary>
    public override bool FindMinMax(out double min, out double max, ChartWindow window)
    {
        min = double.MaxValue;
        max = double.MinValue;
        foreach (var tool in tools)
        {
            var toolBase = tool as TradingToolViewBase;
            if (toolBase == null)
                continue;

            var type = toolBase.GetType();
            if (!ShowPositions && type == typeof(PositionTradingToolView))
            {
                continue;
            }

            if (!ShowOrders && (type == typeof(OrderTradingToolView) || type == typeof(BracketTradingToolView)))
            {
                continue;
            }

            if (toolBase is UserTradeTradingToolView toolModifyBase && !toolModifyBase.Active)
                continue;
            if (toolBase.Price > max)
                max = toolBase.Price;
            if (toolBase.Price < min)
                min = toolBase.Price;
        }

        // Absolute series keep raw prices; relative and log series get the range converted with
        // their data converters.
        switch (Chart.cashItemSeriesSettings.DataType)
        {
            case ChartCashItemSeriesDataType.Relative:
                min = Chart.cashItemSeriesSettings.relativeDataConverter.Calculate(min);
                max = Chart.cashItemSeriesSettings.relativeDataConverter.Calculate(max);
                break;
            case ChartCashItemSeriesDataType.Log:
                min = Chart.cashItemSeriesSettings.logDataConverter.Calculate(min);
                max = Chart.cashItemSeriesSettings.logDataConverter.Calculate(max);
                break;
        }
        return true;
    }

    /// <summary>
    /// A tool is skipped when it is a hidden trading view or is folded into a collapsed group by
    /// the last DrawAllTools pass; the time frame and window arguments are not consulted.
    /// </summary>
    public override bool SkipTool(ToolView tool, bool ignoreTimeFrameCheck = false, IChartWindow window = null)
    {
        if (tool is TradingToolViewBase toolBase && !toolBase.Visible)
            return true;
        if ((tool is ITradingToolVisualGroupingSupport gs) && gs.InGroup && gs.CollapsedByGroup)
        {
            return true;
        }

        return false;
    }
    protected override void ProcessSelectionList(int x, int y, Rectangle screenRectangle)
    {
    }
    /// <summary>
    /// Detaches from the chart event and the progress reporter and disposes the data provider
    /// before base cleanup, so neither event reaches a disposed renderer.
    /// </summary>
    public override void Dispose()
    {
        if (Chart != null)
            Chart.LoadHistoryNewFinished -= OnLoadHistoryFinished;
        if (loadHistoricalTradesProgressIndicator != null)
        {
            loadHistoricalTradesProgressIndicator.ProgressChanged -= OnTradesLoadingProgress;
        }

        dataProvider?.Dispose();
        userTradeTradingToolStyle.RemoveVisibleChangedHandler(OnShowTradesChanged);
        base.Dispose();
    }
    protected override void Subscribe()
    {
    }
    protected override void Unsubscribe()
    {
    }
    /// <summary>
    /// Only the badge prefix is refreshed here; the full badge text picks it up on the next
    /// progress report.
    /// </summary>
    public override void Localize()
    {
        _leftLoadingInfoText = loc._(Strings.LoadingTrades);
        base.Localize();
    }
    /// <summary>
    /// Handles only left and right presses, and only on a chart with valid data. In quick order
    /// entry mode a press inside the main window is consumed and only requests a redraw, because
    /// the order is placed on the click. Otherwise a press on a collapsed group's plate expands the
    /// group by clearing both collapse flags on all its tools. Any other press goes through hover
    /// processing and then to the base handler.
    /// </summary>
    public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
    {
        try
        {
            if (!Chart.HasCorrectData)
                return false;
            if (e.Button != NativeMouseButtons.Left && e.Button != NativeMouseButtons.Right)
            {
                return false;
            }

            // Stored before the quick entry check so ProcessMouseClick can compare the click
            // position against it.
            lastMouseDownLocationWhenPressed = e.Location;
            if (QuickOEMode && e.Window != null)
            {
                if (e.Window.ClientRectangle.Contains(latestMouseMovePoint) && e.Window.IsMainWindow)
                {
                    e.NeedRedraw = true;
                    return true;
                }
            }

            // Uses the groups from the last painted frame, so the plate rectangles match what is
            // on screen.
            if (groupedToolsRenderers != null)
            {
                foreach (var rend in groupedToolsRenderers)
                {
                    if (rend.Collapsed)
                    {
                        if (rend.Rectangle.Contains(e.Location))
                        {
                            foreach (var tool in rend.Tools)
                            {
                                tool.CollapsedByGroup = false;
                                ((TradingToolViewBase)tool).Collapsed = false;
                            }

                            e.NeedRedraw = true;
                            return true;
                        }
                    }
                }
            }

            ProcessHoverTool(e, e.Location.X, e.Location.Y);
            return base.ProcessMouseDown(e);
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
        return false;
    }
    /// <summary>
    /// Every tool receives the move, then the position is stored for Draw and ProcessMouseClick. In
    /// quick entry mode moves inside the main window force a redraw so the plates follow the
    /// cursor; while any tool is being dragged the move also counts as handled.
    /// </summary>
    public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
    {
        try
        {
            if (!Chart.HasCorrectData)
                return false;
            base.ProcessMouseMove(e);
            foreach (var tool in tools)
            {
                tool.HandleMouseMove(e);
            }

            latestMouseMovePoint = e.Location;
            if (QuickOEMode && e.Window != null)
            {
                if (e.Window.ClientRectangle.Contains(latestMouseMovePoint) && e.Window.IsMainWindow)
                {
                    e.NeedRedraw = true;
                    return true;
                }
            }

            if (MovingTools.Count > 0)
            {
                return true;
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
        return false;
    }
    /// <summary>
    /// Hover processing on release runs only when the hovered tool is not in right-click light
    /// state, the same condition QuickOEMode tests.
    /// </summary>
    public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
    {
        if (!Chart.HasCorrectData)
            return false;
        if (HoverTool != null && (HoverTool.RightClickTracker == null || !HoverTool.RightClickTracker.IsLight))
        {
            ProcessHoverTool(e, e.Location.X, e.Location.Y);
        }
        return base.ProcessMouseUp(e);
    }
    /// <summary>
    /// Turns a click into an order: the click's Y becomes a price rounded to tick size, the quote
    /// position and mouse button select an order type, and the entry parameters are filled with
    /// price, side and, in reduce-only mode, the reduce-only flag. Nothing is placed when the click
    /// moved more than 5 px from the press on either axis, lies outside the main window, or there
    /// is no quote. Validated parameters go to the confirmation plugin when ShowOEPanel is set,
    /// otherwise straight to TryPlaceOrder; true is returned only when the request was passed on.
    /// </summary>
    public override bool ProcessMouseClick(ChartMouseNativeEventArgs e)
    {
        try
        {
            if (QuickOEMode && e.Window != null)
            {
                if (e.Window.ClientRectangle.Contains(latestMouseMovePoint) && e.Window.IsMainWindow && !IsOutsideTolerance(lastMouseDownLocationWhenPressed, e.Location, 5))
                {
                    // Uses the click's own Y, not the last move point, so the price matches where
                    // the click happened.
                    var price = ((ChartWindow)e.Window).PointsConverter.GetDataY(e.Y);
                    // Absolute series need no conversion; relative and log values are reverted to
                    // prices before tick rounding.
                    switch ((ChartCashItemSeriesDataType)(Chart.cashItemSeriesSettings != null ? Chart.cashItemSeriesSettings.DataType : 0))
                    {
                        case ChartCashItemSeriesDataType.Relative:
                            price = Chart.cashItemSeriesSettings.relativeDataConverter.Revert(price);
                            break;
                        case ChartCashItemSeriesDataType.Log:
                            price = Chart.cashItemSeriesSettings.logDataConverter.Revert(price);
                            break;
                    }

                    price = CurrentSymbol.RoundPriceToTickSize(price, double.NaN);
                    var ocoPos = GetOCOMouseClickPosition(price);
                    if (ocoPos == OCOMouseClickPosition.NoQuote)
                    {
                        return false;
                    }

                    if (chartPanelContext != null)
                    {
                        // For example a left click above the ask picks the connection's first
                        // order-capable Stop type; getOrderTypeByMouseButton holds the full table.
                        var type = getOrderTypeByMouseButton(e.Button, ocoPos, CurrentSymbol.ConnectionId);
                        if (type == null)
                        {
                            ResetQuickOE();
                            return false;
                        }

                        // In reduce-only mode the click is dropped when the rules manager does not
                        // report global order placement as allowed for this account and symbol.
                        if (ReduceOnlyMode && Core.Instance.RulesManager.IsAllowed(TradingOperation.GlobalOrderPlace, CurrentAccount, CurrentSymbol).Status != TradingOperationStatus.Allowed)
                        {
                            return false;
                        }

                        // Parameters come from chartPanelContext for the chosen type; type, price
                        // and side are then set from the click.
                        var parameters = chartPanelContext.CurrentPlaceOrderParameters(type);
                        if (parameters.OrderType == null)
                        {
                            ResetQuickOE();
                            return false;
                        }

                        if (!parameters.IsValid())
                        {
                            ResetQuickOE();
                            return false;
                        }

                        // Stop-behaviour types take the clicked price as their trigger; every
                        // other behaviour, limit included, takes it as the order price.
                        if (parameters.OrderType.Behavior == OrderTypeBehavior.Stop)
                        {
                            parameters.TriggerPrice = price;
                        }
                        else
                        {
                            parameters.Price = price;
                        }
                        // Side follows the reported button: left buys and anything else sells. The
                        // system button swap only changes which plate shows which side, not this
                        // mapping.
                        parameters.Side = (e.Button == NativeMouseButtons.Left) ? Side.Buy : Side.Sell;
                        if (ReduceOnlyMode)
                        {
                            // Adds the reduce-only setting when it is absent and writes the list
                            // back to AdditionalParameters, otherwise sets the existing item to
                            // true.
                            var settingItem = parameters.AdditionalParameters.GetItemByName(OrderParameterKeys.REDUCE_ONLY);
                            if (settingItem == null)
                            {
                                settingItem = new SettingItemBoolean(OrderParameterKeys.REDUCE_ONLY, true);
                                var list = parameters.AdditionalParameters;
                                list.Add(settingItem);
                                parameters.AdditionalParameters = list;
                            }
                            else
                            {
                                settingItem.Value = true;
                            }
                        }
                        // The order type's own validation runs last; a failure is shown to the
                        // user and logged, and nothing is sent.
                        var checkResult = parameters.OrderType.ValidateOrderRequestParameters(parameters);
                        if (checkResult.State == ValidateState.Fail)
                        {
                            Application.Instance.Notifications.ShowError(checkResult.Reason);
                            Core.Instance.Loggers.Log(Strings.NewOrder + parameters + " " + Strings.Is + " " + checkResult.Reason, LoggingLevel.UI);
                            return false;
                        }

                        Core.Instance.Loggers.Log(Chart?.SendingSource + Strings.RequestForSending, LoggingLevel.UI);
                        latestClickPlaceOrderParameters = parameters;
                        // With the panel on, mouse trading is switched off first and the
                        // confirmation plugin is either looked up by its cached ID or opened;
                        // without it the order is placed directly with
                        // ContinueMultiplePlacementAction as the follow-up.
                        if (ShowOEPanel)
                        {
                            Chart?.CommandProcessor.ExecuteCommand(new MouseTradingChartCommand(Chart, false));

                            if (!string.IsNullOrEmpty(_newPlaceOrderConfirmId))
                            {
                                Application.Instance.SendCommand(new ApplicationCommandGetPluginByID
                                {
                                    ID = _newPlaceOrderConfirmId,
                                    CommandCallback = ShowQuickOE
                                });
                            }
                            else
                            {
                                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                                {
                                    Name = ApplicationPlugins.PlaceOrderConfirm,
                                    CommandCallback = UpdateCachedPluginID
                                });
                            }
                        }
                        else
                        {
                            chartPanelContext.TryPlaceOrder(parameters, ContinueMultiplePlacementAction);
                        }
                        return true;
                    }
                }
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
            ResetQuickOE();
        }
        return false;
    }
    /// <summary>
    /// Callback for opening or finding the confirmation plugin: caches the plugin's ID for reuse
    /// and fills it with the last click's parameters under the OrderData key. A null plugin clears
    /// the cached ID so the next click opens a fresh one.
    /// </summary>
    private void UpdateCachedPluginID(IPlugin plugin)
    {
        if (plugin is not null)
        {
            _newPlaceOrderConfirmId = plugin.ID;
            if (latestClickPlaceOrderParameters is not null)
            {
                plugin.Populate(new PluginParameters().Add("OrderData", latestClickPlaceOrderParameters));
                return;
            }
        }
        else
        {
            _newPlaceOrderConfirmId = null;
        }
    }
    /// <summary>
    /// Maps button and quote position to the first order-capable type of the symbol's connection:
    /// left above the ask gives Stop, left in the spread or below the bid gives Limit; right above
    /// the ask or in the spread gives Limit, right below the bid gives Stop. NoQuote, any other
    /// button, a null connection lookup or no matching type returns null.
    /// </summary>
    private static OrderType getOrderTypeByMouseButton(NativeMouseButtons button, OCOMouseClickPosition pos, string connectionId)
    {
        var availableOrderTypes = Core.Instance.Connections[connectionId]?.BusinessObjects?.OrderTypes;
        if (button == NativeMouseButtons.Left)
        {
            switch (pos)
            {
                case OCOMouseClickPosition.Above:
                    return availableOrderTypes?.FirstOrDefault(t => t.Behavior == OrderTypeBehavior.Stop && t.Usage.HasFlag(OrderTypeUsage.Order));
                case OCOMouseClickPosition.Spread:
                    return availableOrderTypes?.FirstOrDefault(t => t.Behavior == OrderTypeBehavior.Limit && t.Usage.HasFlag(OrderTypeUsage.Order));
                case OCOMouseClickPosition.Below:
                    return availableOrderTypes?.FirstOrDefault(t => t.Behavior == OrderTypeBehavior.Limit && t.Usage.HasFlag(OrderTypeUsage.Order));
                default:
                    break;
            }
        }
        else if (button == NativeMouseButtons.Right)
        {
            switch (pos)
            {
                case OCOMouseClickPosition.Above:
                    return availableOrderTypes?.FirstOrDefault(t => t.Behavior == OrderTypeBehavior.Limit && t.Usage.HasFlag(OrderTypeUsage.Order));
                case OCOMouseClickPosition.Spread:
                    return availableOrderTypes?.FirstOrDefault(t => t.Behavior == OrderTypeBehavior.Limit && t.Usage.HasFlag(OrderTypeUsage.Order));
                case OCOMouseClickPosition.Below:
                    return availableOrderTypes?.FirstOrDefault(t => t.Behavior == OrderTypeBehavior.Stop && t.Usage.HasFlag(OrderTypeUsage.Order));
            }
        }
        return null;
    }
    /// <summary>
    /// Determines where the price lies relative to the current bid/ask.
    /// </summary>
    /// <param name="price"></param>
    private OCOMouseClickPosition GetOCOMouseClickPosition(double price)
    {
        // A missing symbol has no quote at all.
        if (CurrentSymbol == null)
        {
            return OCOMouseClickPosition.NoQuote;
        }

        // Checks run in order: at or above the ask wins even when the bid is unknown, then at or
        // below the bid, then strictly between both. With bid 99.5 and ask 100, a price of 100 is
        // Above, 99.5 is Below and 99.75 is Spread; a NaN price fails every comparison and yields
        // NoQuote.
        if (!double.IsNaN(CurrentSymbol.Ask) && price >= CurrentSymbol.Ask)
        {
            return OCOMouseClickPosition.Above;
        }

        if (!double.IsNaN(CurrentSymbol.Bid) && price <= CurrentSymbol.Bid)
        {
            return OCOMouseClickPosition.Below;
        }

        if (!double.IsNaN(CurrentSymbol.Ask) && !double.IsNaN(CurrentSymbol.Bid) && (price < CurrentSymbol.Ask && price > CurrentSymbol.Bid))
        {
            return OCOMouseClickPosition.Spread;
        }

        return OCOMouseClickPosition.NoQuote;
    }
    private void ResetQuickOE()
    {
    }
    /// <summary>
    /// Compares each axis on its own rather than straight-line distance: with tolerance 5, a move
    /// of (4, 4) is inside while (6, 0) is outside.
    /// </summary>
    private static bool IsOutsideTolerance(Point p1, Point p2, double tolerance)
    {
        double dx = p1.X >= p2.X ? p1.X - p2.X : p2.X - p1.X;
        double dy = p1.Y >= p2.Y ? p1.Y - p2.Y : p2.Y - p1.Y;
        return dx > tolerance || dy > tolerance;
    }
    #region Adding/Removing
    /// <summary>
    /// Adds or refreshes the views for one order. An order without a position id gets an order view
    /// plus take-profit and stop-loss views through AddBrackets; an order tied to a position
    /// becomes a single bracket view only when its type is bracket-usable. Known views are
    /// refreshed with Updated instead of duplicated, each insert re-sorts the list by price, and
    /// order views are re-shifted at the end.
    /// </summary>
    public void AddOrder(IOrder order)
    {
        TradingToolViewBase oldTool = GetToolByTicketAndType(order.Id, typeof(OrderTradingToolView));
        if (oldTool == null)
        {
            if (string.IsNullOrEmpty(order.PositionId))
            {
                // Each insert re-sorts the whole list with ToolPriceComparer so views stay in
                // price order.
                tools.Add(new OrderTradingToolView(order, chartPanelContext, this, orderTradeStyle, bracketsTradingToolStyle));
                tools.Sort(new ToolPriceComparer());
                AddBrackets(order);
            }
            else
            {
                // Positional orders are looked up under their own id as a bracket view rather than
                // an order view.
                oldTool = GetToolByTicketAndType(order.Id, typeof(BracketTradingToolView));
                if (oldTool == null)
                {
                    var positionStops = GetPositionalBracketTool(order);
                    if (positionStops != null)
                    {
                        tools.Add(positionStops);
                        tools.Sort(new ToolPriceComparer());
                    }
                }
                else
                {
                    oldTool.Updated();
                }
            }
        }
        else
        {
            oldTool.Updated();
            AddBrackets(order);
        }

        ShiftAllTools();
    }
    /// <summary>
    /// Trade markers are appended without re-sorting, unlike orders and positions; a known trade id
    /// only refreshes its view.
    /// </summary>
    public void AddNewTrade(Trade trade)
    {
        TradingToolViewBase oldTool = GetToolByTicketAndType(trade.Id, typeof(UserTradeTradingToolView));
        if (oldTool == null)
        {
            tools.Add(CreateUserTradeView(trade));
        }
        else
        {
            oldTool.Updated();
        }
    }
    /// <summary>
    /// Keeps an order's attached take-profit and stop-loss views in step with the order. A view
    /// exists for each bracket that is set while the order has at most one stop-loss item and at
    /// most one take-profit item; if either list holds more than one item, both views are removed.
    /// Views are found by order id plus TP_SUFFIX or SL_SUFFIX, and removals are collected and
    /// applied once at the end.
    /// </summary>
    private void AddBrackets(IOrder order)
    {
        List<TradingToolViewBase> toRemove = new List<TradingToolViewBase>();
        bool stopHasMuiltipleLossOrderEntry = order.StopLossItems.Length > 1 || order.TakeProfitItems.Length > 1;

        if (order.TakeProfit != null && !stopHasMuiltipleLossOrderEntry)
        {
            TradingToolViewBase oldToolTP = GetToolByTicketAndType(order.Id + TP_SUFFIX, typeof(BracketTradingToolView));
            if (oldToolTP == null)
            {
                tools.Add(new BracketTradingToolView(order, null, chartPanelContext, this, false, bracketsTradingToolStyle.TakeProfit));
                tools.Sort(new ToolPriceComparer());
            }
            else
            {
                oldToolTP.Updated();
            }
        }
        else
        {
            TradingToolViewBase oldToolTP = GetToolByTicketAndType(order.Id + TP_SUFFIX, typeof(BracketTradingToolView));
            if (oldToolTP != null)
            {
                toRemove.Add(oldToolTP);
            }
        }

        if (order.StopLoss != null && !stopHasMuiltipleLossOrderEntry)
        {
            TradingToolViewBase oldToolSL = GetToolByTicketAndType(order.Id + SL_SUFFIX, typeof(BracketTradingToolView));
            if (oldToolSL == null)
            {
                tools.Add(new BracketTradingToolView(order, null, chartPanelContext, this, true, bracketsTradingToolStyle.StopLoss));
                tools.Sort(new ToolPriceComparer());
            }
            else
            {
                oldToolSL.Updated();
            }
        }
        else
        {
            TradingToolViewBase oldToolSL = GetToolByTicketAndType(order.Id + SL_SUFFIX, typeof(BracketTradingToolView));
            if (oldToolSL != null)
            {
                toRemove.Add(oldToolSL);
            }
        }
        RemoveTradingToolViewBase(toRemove);
    }
    /// <summary>
    /// A new position view is inserted in price order, after which every bracket view whose
    /// Position is still null is refreshed; a known position only refreshes its view.
    /// </summary>
    public void AddPosition(Position position)
    {
        TradingToolViewBase oldTool = GetToolByTicketAndType(position.Id, typeof(PositionTradingToolView));
        if (oldTool == null)
        {
            tools.Add(new PositionTradingToolView(position, chartPanelContext, this, positionTradeStyle, bracketsTradingToolStyle));
            tools.Sort(new ToolPriceComparer());
            foreach (var tool in tools)
            {
                if (tool is BracketTradingToolView brackets)
                {
                    if (brackets.Position == null)
                    {
                        brackets.Updated();
                    }
                }
            }
        }
        else
        {
            oldTool.Updated();
        }
    }
    /// <summary>
    /// Looks the main view up as an order view or, for an order tied to a position, as a bracket
    /// view; attached TP and SL views are looked up only when the order still reports those
    /// brackets.
    /// </summary>
    public void RemoveOrder(IOrder order)
    {
        List<TradingToolViewBase> toRemove = new List<TradingToolViewBase>();
        TradingToolViewBase oldTool = GetToolByTicketAndType(order.Id, string.IsNullOrEmpty(order.PositionId) ? typeof(OrderTradingToolView) : typeof(BracketTradingToolView));

        if (oldTool != null)
        {
            toRemove.Add(oldTool);
        }

        if (order.TakeProfit != null)
        {
            TradingToolViewBase oldToolTP = GetToolByTicketAndType(order.Id + TP_SUFFIX, typeof(BracketTradingToolView));
            if (oldToolTP != null)
            {
                toRemove.Add(oldToolTP);
            }
        }
        if (order.StopLoss != null)
        {
            TradingToolViewBase oldToolSL = GetToolByTicketAndType(order.Id + SL_SUFFIX, typeof(BracketTradingToolView));
            if (oldToolSL != null)
            {
                toRemove.Add(oldToolSL);
            }
        }
        RemoveTradingToolViewBase(toRemove);
        ShiftAllTools();
    }
    /// <summary>
    /// Removes only the position's own view; no re-shift of order views follows.
    /// </summary>
    public void RemovePosition(Position position)
    {
        List<TradingToolViewBase> toRemove = new List<TradingToolViewBase>();
        TradingToolViewBase oldTool = GetToolByTicketAndType(position.Id, typeof(PositionTradingToolView));

        if (oldTool != null)
        {
            toRemove.Add(oldTool);
        }
        RemoveTradingToolViewBase(toRemove);
    }
    /// <summary>
    /// Each view is taken out of the list and then disposed; null entries are ignored.
    /// </summary>
    private void RemoveTradingToolViewBase(List<TradingToolViewBase> toRemove)
    {
        foreach (var removeTool in toRemove)
        {
            if (removeTool != null)
            {
                tools.Remove(removeTool);
                removeTool.Dispose();
            }
        }
    }
    #endregion adding/updating/removing
    /// <summary>
    /// The trades argument is not used; the rebuild reads the provider's LoadedUserTrades instead.
    /// </summary>
    public void OnHistoricalTradesLoadingFinished(Trade[] trades)
    {
        RepopulateTools();
    }
    /// <summary>
    /// Requests the user's trades from the first bar's left time to the last bar's right edge,
    /// built from its ticks as UTC, with progress going to the loading badge. Nothing is requested
    /// for a missing or disconnected symbol or a chart without bars.
    /// </summary>
    private void RefreshTrades()
    {
        if (CurrentSymbol == null || CurrentSymbol.State != BusinessObjectState.Connected)
            return;
        if (!(Chart.MainCashItemSeries?.Count > 0))
            return;
        DateTime start = Chart.MainCashItemSeries.CashItem[0].TimeLeft;
        DateTime end = new DateTime(Chart.MainCashItemSeries.CashItem[Chart.MainCashItemSeries.Count - 1].TicksRight, DateTimeKind.Utc);
        dataProvider.LoadHistoricalUserTradesAsync(start, end, loadHistoricalTradesProgressIndicator);
    }
    private void OnTradesLoadingProgress(object sender, float e)
    {
        // The reported value is divided by 100 and formatted with one optional decimal, so a
        // report of 4250 shows 42.5% and 5000 shows 50%.
        _loadingInfoText = $"{_leftLoadingInfoText}{Strings.EmptySpace}{(e / 100f):0.#}%";
    }
    
    private void OnShowTradesChanged(bool showTrades)
    {
        // Ignored unless ShowTrades is already on, so a visibility notification never starts a
        // load while trades are hidden.
        if (!ShowTrades) return;
        if (showTrades)
        {
            RefreshTrades();
        }
    }
    /// <summary>
    /// Asks every order view to recompute its shift; other view kinds are left alone.
    /// </summary>
    private void ShiftAllTools()
    {
        foreach (var tool in tools)
        {
            if (tool is OrderTradingToolView orderTradeTool)
            {
                orderTradeTool.ShiftAllTools();
            }
        }
    }
    /// <summary>
    /// Both event arguments are ignored; only the trade visibility matters.
    /// </summary>
    private void OnLoadHistoryFinished(CashItem arg1, bool arg2)
    {
        if (ShowTrades)
        {
            RefreshTrades();
        }
    }
    /// <summary>
    /// Linear search for a trading view whose ID equals the ticket and whose runtime type is
    /// exactly the given type, so subclasses never match. Returns the first match or null; an
    /// exception on one entry is logged and the search continues.
    /// </summary>
    internal TradingToolViewBase GetToolByTicketAndType(string ticket, Type type)
    {
        for (int i = 0; i < tools.Count; i++)
        {
            try
            {
                if (tools[i] is not TradingToolViewBase p)
                    continue;
                if (p.ID != ticket)
                    continue;
                if (p.GetType() != type)
                    continue;
                return p;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        return null;
    }
    /// <summary>
    /// Disposes all current views and builds a fresh list from the provider's orders, positions and
    /// loaded trades, then re-shifts order views. Nothing changes while the provider is missing or
    /// not ready. The bracket rule matches AddBrackets: TP and SL views only when each item list
    /// holds at most one entry, but unlike AddOrder the new list is not sorted by price.
    /// </summary>
    public override void RepopulateTools()
    {
        if (dataProvider == null || !dataProvider.IsReady) return;
        DestroyTools();
        var orders = dataProvider.GetOrders();
        var positions = dataProvider.GetPositions();
        var trades = dataProvider.LoadedUserTrades;

        List<ToolView> added = new List<ToolView>();
        foreach (var order in orders)
        {
            if (string.IsNullOrEmpty(order.PositionId))
            {
                added.Add(new OrderTradingToolView(order, chartPanelContext, this, orderTradeStyle, bracketsTradingToolStyle));
                if (order.StopLossItems.Length <= 1 && order.TakeProfitItems.Length <= 1)
                {
                    if (order.TakeProfit != null)
                    {
                        added.Add(new BracketTradingToolView(order, null, chartPanelContext, this, false, bracketsTradingToolStyle.TakeProfit));
                    }
                    if (order.StopLoss != null)
                    {
                        added.Add(new BracketTradingToolView(order, null, chartPanelContext, this, true, bracketsTradingToolStyle.StopLoss));
                    }
                }
            }
            else
            {
                var positionStops = GetPositionalBracketTool(order);
                if (positionStops != null)
                    added.Add(positionStops);
            }
        }
        foreach (var position in positions)
        {
            added.Add(new PositionTradingToolView(position, chartPanelContext, this, positionTradeStyle, bracketsTradingToolStyle));
        }
        for (int i = 0; i < trades.Count; i++)
        {
            added.Add(CreateUserTradeView(trades[i]));
        }
        // The new list replaces the field, so views from before the rebuild are no longer
        // referenced by the renderer.
        tools = added;
        ShiftAllTools();
    }
    private void DestroyTools()
    {
        foreach (var da in tools)
        {
            da?.Dispose();
        }
        tools.Clear();
    }
    /// <summary>
    /// No menu is offered when trading is disabled, nothing trading-related is hovered, or trading
    /// is locked, and hovered views of a hidden kind fall back to the base menu. Tools being moved
    /// are refreshed with Updated and the hovered tool gets a synthetic mouse move before the items
    /// for its kind are built. Trade markers get an empty list.
    /// </summary>
    public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
    {
        if (NotTradingContext)
        {
            return null;
        }

        if (!(HoverTool is TradingToolViewBase))
        {
            return null;
        }

        if (Utils.LockTrading)
        {
            return null;
        }

        if (!ShowPositions && HoverTool.GetType() == typeof(PositionTradingToolView))
        {
            return base.GetContextMenu(e, chart);
        }
        if (!ShowOrders && HoverTool.GetType() == typeof(OrderTradingToolView))
        {
            return base.GetContextMenu(e, chart);
        }
        if (!ShowTrades && HoverTool.GetType() == typeof(UserTradeTradingToolView))
        {
            return base.GetContextMenu(e, chart);
        }

        if (MovingTools.Count > 0)
        {
            foreach (var tool in MovingTools.OfType<TradingToolViewBase>())
            {
                tool.Updated();
            }
        }
        HoverTool.HandleMouseMove(chart.ImproveArgs(e));
        List<NativeMenuItem> menuItems = new List<NativeMenuItem>();
        if (HoverTool is PositionTradingToolView positionTool)
        {
            var position = positionTool.Position;
            menuItems.Add(new ClosePositionChartCommand(position).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
            menuItems.Add(new ModifyPositionChartCommand(position).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
            // The break-even submenu passes 0 to 5 with false, then, after a separator, 0 with
            // true.
            NativeMenuItem breakEvenMenu = new()
            {
                Text = loc._(Strings.BreakEven),
                Items = new List<NativeMenuItem>()
                {
                    new ModifySlToBreakevenChartCommand(position,0, false).ToNativeMenuItem(Chart.CommandProcessor,NativeMenuClickType.Close),
                    new ModifySlToBreakevenChartCommand(position,1, false).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close),
                    new ModifySlToBreakevenChartCommand(position,2, false).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close),
                    new ModifySlToBreakevenChartCommand(position,3, false).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close),
                    new ModifySlToBreakevenChartCommand(position,4, false).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close),
                    new ModifySlToBreakevenChartCommand(position,5, false).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close),
                    new NativeMenuSeparator(),
                    new ModifySlToBreakevenChartCommand(position,0, true).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close)
                }
            };
            menuItems.Add(breakEvenMenu);
        }
        else if (HoverTool is BracketTradingToolView bracketTool)
        {
            // A bracket tied to a position is cancelled as an order and edits the position; a
            // bracket attached to a pending order cancels only its own stop-loss or take-profit
            // side and edits the parent order.
            if (bracketTool.Position != null)
            {
                var bracketOrder = bracketTool.BracketOrder;
                menuItems.Add(new CancelOrderChartCommand(Chart, bracketOrder).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
                menuItems.Add(new ModifyPositionChartCommand(bracketTool.Position).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
                menuItems.Add(MakeModifyPriceToNativeMenuItem(bracketOrder));
                menuItems.Add(MakeModifyQuantityToNativeMenuItem(bracketOrder));
            }
            else
            {
                var order = bracketTool.Order;
                menuItems.Add(new CancelBracketChartCommand(order, bracketTool.isSl ? CloseOrderType.StopLoss : CloseOrderType.TakeProfit).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));

                menuItems.Add(new ModifyOrderChartCommand(order).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
                menuItems.Add(MakeModifyPriceToNativeMenuItem(order));
                menuItems.Add(MakeModifyQuantityToNativeMenuItem(order));
            }
        }
        else if (HoverTool is UserTradeTradingToolView)
        {
        }
        else if (HoverTool is OrderTradingToolView orderTradeTool)
        {
            var order = orderTradeTool.Order;
            menuItems.Add(new CancelOrderChartCommand(Chart, order).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
            menuItems.Add(new ModifyOrderChartCommand(order).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
            menuItems.Add(new ChangeToMarketChartCommand(order).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
            menuItems.Add(MakeModifyPriceToNativeMenuItem(order));
            menuItems.Add(MakeModifyQuantityToNativeMenuItem(order));
            // Step up and step down reuse BreakEvenChartCommand with +1 and -1 and replace its
            // menu text.
            NativeMenuItem stepUpMenuItem = new BreakEvenChartCommand(order, 1, Chart.SendingSource).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close);
            stepUpMenuItem.Text = Strings.StepOrderPriceUp;
            menuItems.Add(stepUpMenuItem);
            NativeMenuItem stepDownMenuItem = new BreakEvenChartCommand(order, -1, Chart.SendingSource).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close);
            stepDownMenuItem.Text = Strings.StepOrderPriceDown;
            menuItems.Add(stepDownMenuItem);
        }
        return new NativeContextMenu(Array.Empty<NativeMenuItem>()) { Items = menuItems };
    }
    /// <summary>
    /// Cursor and tooltip are delegated to the hovered trading view; with no such view there is
    /// none.
    /// </summary>
    internal override NativeCursors GetCursor(ChartMouseNativeEventArgs e)
    {
        if (!Chart.HasCorrectData)
            return NativeCursors.None;
        if (HoverTool is TradingToolViewBase tradingTool)
            return tradingTool.GetCursor(e);
        return NativeCursors.None;
    }
    internal override string GetToolTip(ChartMouseNativeEventArgs e)
    {
        if (HoverTool is TradingToolViewBase tradingTool)
            return tradingTool.GetToolTipText(e);
        return null;
    }
    /// <summary>
    /// Recreates every theme-dependent font, brush and pen. The loading badge and the group summary
    /// plates depend on this having run before they are first drawn, since the constructor does not
    /// create them.
    /// </summary>
    public override void ThemeChanged(bool applyToTable)
    {
        base.ThemeChanged(applyToTable);
        positionTradeStyle.OnThemeChanged();
        orderTradeStyle.OnThemeChanged();
        bracketsTradingToolStyle.OnThemeChanged();
        userTradeTradingToolStyle.OnThemeChanged();

        loadingInfoFont = new Font(CurrentTheme.FontFamily, 10, FontStyle.Regular, GraphicsUnit.Pixel);
        loadingInfoBackgroundBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
        loadingInfoTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);

        GroupedSummInfoBackgroundFont = Resources.Fonts.UbuntuRegular11;
        GroupedSummInfoItemBackgroundBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
        groupedToolsDrawPen = new Pen(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
        highlightedToolsBorderDrawPen = new Pen(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
        separatedToolsDrawPen = new Pen(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
        GroupedSummInfoTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        GroupedSummInfoActiveBuyBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.BuyColor);
        GroupedSummInfoActiveSellBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SellColor);
        // The plate backdrop uses the secondary back colour at alpha 204 of 255, about 80 percent
        // opaque.
        GroupedSummInfoBackgroundBrush = new SolidBrush(Color.FromArgb(204, Application.Instance.Themes.SelectedTheme.SecondaryBackColor));
    }

    #region Settings
    /// <summary>
    /// Settings for chart trading tools.
    /// </summary>
    public override IList<SettingItem> Settings
    {
        // Builds one Trading group holding the quick entry, placement mode, alignment, grouping
        // and font items plus one subgroup per style; if building fails partway, the items added
        // so far are still returned inside the group.
        get
        {
            List<SettingItem> settings = new List<SettingItem>();
            try
            {
                settings.Add(new SettingItemBoolean(Strings.QuickOE.QuickOE, ShowOEPanel, 10) { Text = loc._(Strings.QuickOE.ShowOEPanel) });
                var multipleModeItems = new List<SelectItem>() { new SelectItem(Strings.Single, 0) { Text = loc._(Strings.Single) }, new SelectItem(Strings.Multiple, 1) { Text = loc._(Strings.Multiple) } };
                // The selected item is the one whose value matches the current mode: 1 for
                // multiple, 0 for single.
                settings.Add(new SettingItemSelectorLocalized(Strings.QuickOE.PlacingSingleOrMultiple, multipleModeItems.First(selectionPredicate), multipleModeItems)
                {
                    SortIndex = 20,
                    Text = loc._(Strings.OrderPlacingMode)
                });
                // Item values 0 and 1 are cast straight to TradingToolsAlignment in the setter, so
                // they must equal that enum's underlying values.
                var alignmentItems = new List<SelectItem>() { new SelectItem(Strings.Left, 0) { Text = loc._(Strings.Left) }, new SelectItem(Strings.Right, 1) { Text = loc._(Strings.Right) } };
                settings.Add(new SettingItemSelectorLocalized(Strings.Alignment, alignmentItems.First(alignmentPredicate), alignmentItems)
                {
                    SortIndex = 30,
                    Text = loc._(Strings.ToolsAlignment)
                });
                // Values 0, 1 and 2 are cast to TradingToolsGroupingMode in the setter, so they
                // must follow that enum's underlying values.
                var groupingItems = new List<SelectItem>() {
                    new SelectItem(Strings.Off, 0) { Text = loc._(Strings.Off) },
                    new SelectItem(Strings.Offset, 1) { Text = loc._(Strings.Offset) },
                    new SelectItem(Strings.OffsetWithOverlay, 2) { Text = loc._(Strings.OffsetWithOverlay) }
                };
                settings.Add(new SettingItemSelectorLocalized(Strings.LinesGrouping, groupingItems.First(groupingPredicate), groupingItems)
                {
                    SortIndex = 35,
                    Text = loc._(Strings.GroupingForOverlayLines)
                });
                settings.Add(new SettingItemFont(Strings.Font, TextFont, 50)
                {
                    Text = loc._(Strings.Font),
                    SortIndex = 35,
                });

                //Add settings to groups
                settings.Add(new SettingItemGroup(Strings.Positions, positionTradeStyle.Settings));
                settings.Add(new SettingItemGroup(Strings.Orders, orderTradeStyle.Settings));
                settings.Add(new SettingItemGroup(Strings.Brackets, bracketsTradingToolStyle.Settings));
                settings.Add(new SettingItemGroup(Strings.Trades, userTradeTradingToolStyle.Settings));
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            
            return new List<SettingItem>()
            {
                new SettingItemGroup(Strings.Trading, settings)
            };
        }
        // Reads back the layout built by the getter: each item is looked up by name inside the
        // Trading group and applied only if present, and style subgroups only when their value is
        // a setting list. The font goes through TextFont so the glyph font follows.
        set
        {
            try
            {
                var wholeSettings = new SettingsHolder(value);
                if (wholeSettings.TryGetValue(Strings.Trading, out var retVal))
                {
                    var valuesDict = new SettingsHolder((List<SettingItem>)retVal.Value);
                    if (valuesDict.TryGetValue(Strings.QuickOE.QuickOE, out retVal))
                    {
                        ShowOEPanel = (bool)retVal.Value;
                    }

                    if (valuesDict.TryGetValue(Strings.QuickOE.PlacingSingleOrMultiple, out retVal))
                    {
                        ContinuousMultiplePlacementMode = (int)((SelectItem)retVal.Value).Value == 1;
                    }
                    if (valuesDict.TryGetValue(Strings.Alignment, out retVal))
                    {
                        TradingToolsAlignment = (TradingToolsAlignment)(int)((SelectItem)retVal.Value).Value;
                    }

                    if (valuesDict.TryGetValue(Strings.LinesGrouping, out retVal))
                    {
                        TradingToolsGroupingMode = (TradingToolsGroupingMode)(int)((SelectItem)retVal.Value).Value;
                    }

                    if (valuesDict.TryGetValue(Strings.Font, out retVal))
                    {
                        TextFont = (Font)retVal.Value;
                    }

                    if (valuesDict.TryGetValue(Strings.Positions, out retVal))
                    {
                        if (retVal.Value is IList<SettingItem> items)
                        {
                            positionTradeStyle.Settings = items;
                        }
                    }

                    if (valuesDict.TryGetValue(Strings.Orders, out retVal))
                    {
                        if (retVal.Value is IList<SettingItem> items)
                        {
                            orderTradeStyle.Settings = items;
                        }
                    }
                    if (valuesDict.TryGetValue(Strings.Brackets, out retVal))
                    {
                        if (retVal.Value is IList<SettingItem> items)
                        {
                            bracketsTradingToolStyle.Settings = items;
                        }
                    }
                    if (valuesDict.TryGetValue(Strings.Trades, out retVal))
                    {
                        if (retVal.Value is IList<SettingItem> items)
                        {
                            userTradeTradingToolStyle.Settings = items;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Console.Out.WriteLine(ex.StackTrace);
            }
        }
    }
    #endregion

    /// <summary>
    /// Snapping is always turned off for trading tools whatever value is requested.
    /// </summary>
    public override void ApplyNewSnapMode(bool useSnap)
    {
        base.ApplyNewSnapMode(false);
    }

    /// <summary>
    /// Creates the view for an order attached to a position: a bracket-usable Limit type becomes a
    /// take-profit view, a bracket-usable Stop or StopLimit type a stop-loss view. Any other type
    /// returns null, and callers then add nothing.
    /// </summary>
    private BracketTradingToolView GetPositionalBracketTool(IOrder order)
    {
        BracketTradingToolView positionStops = null;
        if (order.OrderType.Behavior == OrderTypeBehavior.Limit
            && order.OrderType.Usage.HasFlag(OrderTypeUsage.Brackets))
        {
            positionStops = new BracketTradingToolView(null, order, chartPanelContext, this, false, bracketsTradingToolStyle.TakeProfit);
        }
        else if (order.OrderType.Behavior == OrderTypeBehavior.Stop || order.OrderType.Behavior == OrderTypeBehavior.StopLimit)
        {
            if (order.OrderType.Usage.HasFlag(OrderTypeUsage.Brackets))
            {
                positionStops = new BracketTradingToolView(null, order, chartPanelContext, this, true, bracketsTradingToolStyle.StopLoss);
            }
        }

        return positionStops;
    }

    /// <summary>
    /// Every trade view shares the two marker dictionaries, and its show-all action toggles
    /// ShowTradeBillets for the whole renderer.
    /// </summary>
    private UserTradeTradingToolView CreateUserTradeView(Trade trade)
    {
        var view = new UserTradeTradingToolView(trade, groupedMarkers, deselectedGroupedMarkers, this, userTradeTradingToolStyle);
        view.SetShowAllTradesAction(OnShowAllTradesClicked);
        return view;
    }

    /// <summary>
    /// Lays out and paints all tools for one window. Visible groupable tools are sorted by
    /// descending price and walked top to bottom; a tool whose row comes within the grouping offset
    /// of the previous one joins a group and is pushed below it. Groups with a collapsed member
    /// become one summary plate, the others get connector lines from each shifted row back to its
    /// price row. Tools are painted ordinary, then highlighted, then hovered, and orders sharing a
    /// group id get a link line.
    /// </summary>
    protected override void DrawAllTools(Graphics gr, ChartWindow window, ChartRendererDrawingAdvancedParams param)
    {
        var currentGroupedToolsRenderers = new List<GroupedToolsRenderer>();
        var r = window.ClientRectangle;
        // OffsetPercentage is a percent of the window width: 10 on an 800 px window gives an 80 px
        // shift for summary plates and order link lines.
        var rangeOffset = orderTradeStyle.OffsetPercentage / 100.0;
        var roundedPatternRangeOffset = (int)(rangeOffset * r.Width);
        // The sort key is the first data point's Y value, highest first, so on a normal price axis
        // the walk below runs from the top of the window downward.
        var allSupportedTools = new List<ITradingToolVisualGroupingSupport>(tools.ToList()
            .Where(t => t is TradingToolViewBase { Visible: true })
            .Where(t => t is ITradingToolVisualGroupingSupport)
            .OrderByDescending(t => t.dataCacheTool.Points[0][1]).Cast<ITradingToolVisualGroupingSupport>());

        // Group state is reset on every tool before filtering, so tools being modified also lose
        // any shift from the previous frame.
        allSupportedTools.ForEach(ResetGroupedState);

        // Tools whose trade is being modified stay out of grouping and the highlight pass but are
        // still drawn by the tools loop.
        allSupportedTools = new List<ITradingToolVisualGroupingSupport>(allSupportedTools.Where(t => !t.TradeWasModified));

        if (TradingToolsGroupingMode != TradingToolsGroupingMode.Off)
        {
            int toolScreenY_prev = -1;
            // Minimum gap in pixels between consecutive rows: 10 with Offset and 6 with
            // OffsetWithOverlay.
            int offset = 10;
            if (TradingToolsGroupingMode == TradingToolsGroupingMode.OffsetWithOverlay)
            {
                offset = 6;
            }
            ITradingToolVisualGroupingSupport prevTool = null;
            GroupedToolsRenderer currentGroupedRenderer = null;
            foreach (var currTool in allSupportedTools)
            {
                int toolScreenY = (int)window.PointsConverter.GetScreenY(currTool.OriginalPrice);
                // Tools more than 100 px beyond the window's top or bottom neither join a group
                // nor become the previous row.
                if (toolScreenY < r.Top - 100 || toolScreenY > r.Bottom + 100)
                {
                    continue;
                }

                var toolScreenYShifted = toolScreenY - offset;
                // With offset 10, tools at rows 200 and 205 collide because 205 - 10 < 200, so the
                // second joins the first's group and moves to 200 plus its height; a row of 215
                // starts fresh. The toolScreenY_prev > 0 test means a previous row at 0 or above
                // the window never starts a group.
                if (toolScreenY_prev > 0 && toolScreenYShifted < toolScreenY_prev)
                {
                    if (currentGroupedRenderer == null)
                    {
                        currentGroupedToolsRenderers.Add(currentGroupedRenderer = new GroupedToolsRenderer());
                        currentGroupedRenderer.Append(prevTool, prevTool == HoverTool);
                    }

                    currentGroupedRenderer.Append(currTool, currTool == HoverTool);
                    // The shifted row becomes the previous row, so a run of close tools stacks
                    // downward one tool height at a time.
                    currTool.ShiftedYCoord = toolScreenY = toolScreenY_prev + currTool.Heigth;
                }
                else
                {
                    currentGroupedRenderer = null;
                }

                toolScreenY_prev = toolScreenY;
                prevTool = currTool;
            }

            // In a group containing the hovered tool, only that tool draws its pointer.
            foreach (var groupedToolsRenderer in currentGroupedToolsRenderers)
            {
                if (groupedToolsRenderer.HasHover)
                {
                    foreach (var tool in groupedToolsRenderer.Tools)
                    {
                        tool.DrawPointer = tool == HoverTool;
                    }
                }
            }
        }

        if (currentGroupedToolsRenderers.Count > 0)
        {
            // The last bar's close picks which member positions a collapsed plate: the one whose
            // price is nearest to it.
            var lastPrice = Chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.End][PriceType.Close];
            var smoothingMode = gr.SmoothingMode;
            gr.SmoothingMode = SmoothingMode.None;
            foreach (var groupedToolsRenderer in currentGroupedToolsRenderers)
            {
                // One member that is collapsed or already folded by a group collapses the whole
                // group.
                if (groupedToolsRenderer.Tools.Any(t => t is TradingToolViewBase { Collapsed: true }) || groupedToolsRenderer.Tools.Any(t => t.CollapsedByGroup))
                {
                    groupedToolsRenderer.Collapsed = true;
                    var anyToolToUseItsParameters = groupedToolsRenderer.Tools.First();
                    foreach (var anyToolToUseItsParamete in groupedToolsRenderer.Tools)
                    {
                        if (Math.Abs(lastPrice - anyToolToUseItsParamete.OriginalPrice) <
                            Math.Abs(lastPrice - anyToolToUseItsParameters.OriginalPrice))
                        {
                            anyToolToUseItsParameters = anyToolToUseItsParamete;
                        }
                    }

                    var intScreenY = (int)window.PointsConverter.GetScreenY(anyToolToUseItsParameters.OriginalPrice);
                    // The text row sits 4 px above the chosen member's row, while each item
                    // rectangle starts 11 px above it and is 17 px tall.
                    int toolScreenYShifted = intScreenY - 4;
                    var groupedInfo = CollectOcoButtonInfo(groupedToolsRenderer.Tools);
                    var pairOfQueues = new Queue<TempBrushPair>();
                    var symbol = Chart.Model.Symbol;
                    // Layout starts 7 px right of the window's left edge plus the percentage
                    // offset; the end cursor starts 10 px further, which is the space
                    // DrawColoredInfoBytool gives the leading icon.
                    var locationXStart = r.Left + 7 + roundedPatternRangeOffset;
                    var locationXEnd = locationXStart + 10;

                    // These calls measure and queue one rectangle per non-empty category in a
                    // fixed order; the DrawColoredInfoBytool calls below must keep the same order
                    // because they dequeue those rectangles one by one.
                    DrawInfoPattern(gr, $"{groupedInfo.positionsCount}{Strings.PositionsCountShortName}", groupedInfo.positionsBuyVolume, groupedInfo.positionsSellVolume, pairOfQueues, symbol, intScreenY, ref locationXEnd, ref locationXStart);
                    DrawInfoPattern(gr, $"{groupedInfo.limitOrdersCount}{Strings.LimitOrdersCountShortName}", groupedInfo.limitBuyVolume, groupedInfo.limitSellVolume, pairOfQueues, symbol, intScreenY, ref locationXEnd, ref locationXStart);
                    DrawInfoPattern(gr, $"{groupedInfo.otherOrdersCount}{Strings.OtherOrdersCountShortName}", groupedInfo.otherBuyVolume, groupedInfo.otherSellVolume, pairOfQueues, symbol, intScreenY, ref locationXEnd, ref locationXStart);
                    DrawInfoPattern(gr, $"{groupedInfo.localLimitOrdersCount}{Strings.LocalLimitOrdersCountShortName}", groupedInfo.localLimitBuyVolume, groupedInfo.localLimitSellVolume, pairOfQueues, symbol, intScreenY, ref locationXEnd, ref locationXStart);
                    DrawInfoPattern(gr, $"{groupedInfo.localOtherOrdersCount}{Strings.LocalOtherOrdersCountShortName}", groupedInfo.localOtherBuyVolume, groupedInfo.localOtherSellVolume, pairOfQueues, symbol, intScreenY, ref locationXEnd, ref locationXStart);
                    DrawInfoPattern(gr, $"{groupedInfo.stopLossCount}{Strings.StopLossCountShortName}", groupedInfo.stopLossBuyVolume, groupedInfo.stopLossSellVolume, pairOfQueues, symbol, intScreenY, ref locationXEnd, ref locationXStart);
                    DrawInfoPattern(gr, $"{groupedInfo.takeProfitCount}{Strings.TakeProfitCountShortName}", groupedInfo.takeProfitBuyVolume, groupedInfo.takeProfitSellVolume, pairOfQueues, symbol, intScreenY, ref locationXEnd, ref locationXStart);

                    // For right alignment every queued rectangle moves right by the same amount,
                    // so the row ends near the window's right edge minus the percentage offset.
                    if (TradingToolsAlignment == TradingToolsAlignment.Right)
                    {
                        var shiftLeftPoint = r.Right - locationXEnd - roundedPatternRangeOffset;
                        foreach (var infoItem in pairOfQueues)
                        {
                            infoItem.backgroudInfoRectangle.X += shiftLeftPoint;
                        }
                    }

                    // The backdrop starts at the first queued item and is inflated 3 px on each
                    // side to frame the items.
                    var backgroudInfoRectangle = pairOfQueues.Peek();
                    var rectToPaint = new Rectangle(backgroudInfoRectangle.backgroudInfoRectangle.Location, new Size(TradingToolsAlignment == TradingToolsAlignment.Right ? locationXEnd : (locationXEnd - backgroudInfoRectangle.backgroudInfoRectangle.Left), backgroudInfoRectangle.backgroudInfoRectangle.Height));
                    rectToPaint.Inflate(3, 3);
                    gr.DrawRoundedRectangle(rectToPaint, 7, Strings.EmptySpace, GroupedSummInfoBackgroundBrush, Color.Empty, null, false, null, null, RectangleEdgeFilter.All, Point.Empty, 2, 0);
                    rectToPaint.Inflate(-3, -3);
                    // Stored without the 3 px margin; ProcessMouseDown and AllowTrackCursor
                    // hit-test this rectangle.
                    groupedToolsRenderer.Rectangle = rectToPaint;
                    var hover = Chart.lastMouseMoveArgs != null && groupedToolsRenderer.Rectangle.Contains(Chart.lastMouseMoveArgs.Location);
                    bool textWasPrinted = false;
                    DrawColoredInfoBytool(gr, $"{groupedInfo.positionsCount}{Strings.PositionsCountShortName}", groupedInfo.positionsBuyVolume, groupedInfo.positionsSellVolume, pairOfQueues, symbol, toolScreenYShifted, hover, ref textWasPrinted);
                    DrawColoredInfoBytool(gr, $"{groupedInfo.limitOrdersCount}{Strings.LimitOrdersCountShortName}", groupedInfo.limitBuyVolume, groupedInfo.limitSellVolume, pairOfQueues, symbol, toolScreenYShifted, hover, ref textWasPrinted);
                    DrawColoredInfoBytool(gr, $"{groupedInfo.otherOrdersCount}{Strings.OtherOrdersCountShortName}", groupedInfo.otherBuyVolume, groupedInfo.otherSellVolume, pairOfQueues, symbol, toolScreenYShifted, hover, ref textWasPrinted);
                    DrawColoredInfoBytool(gr, $"{groupedInfo.localLimitOrdersCount}{Strings.LocalLimitOrdersCountShortName}", groupedInfo.localLimitBuyVolume, groupedInfo.localLimitSellVolume, pairOfQueues, symbol, toolScreenYShifted, hover, ref textWasPrinted);
                    DrawColoredInfoBytool(gr, $"{groupedInfo.localOtherOrdersCount}{Strings.LocalOtherOrdersCountShortName}", groupedInfo.localOtherBuyVolume, groupedInfo.localOtherSellVolume, pairOfQueues, symbol, toolScreenYShifted, hover, ref textWasPrinted);
                    DrawColoredInfoBytool(gr, $"{groupedInfo.stopLossCount}{Strings.StopLossCountShortName}", groupedInfo.stopLossBuyVolume, groupedInfo.stopLossSellVolume, pairOfQueues, symbol, toolScreenYShifted, hover, ref textWasPrinted);
                    DrawColoredInfoBytool(gr, $"{groupedInfo.takeProfitCount}{Strings.TakeProfitCountShortName}", groupedInfo.takeProfitBuyVolume, groupedInfo.takeProfitSellVolume, pairOfQueues, symbol, toolScreenYShifted, hover, ref textWasPrinted);

                    // Members are marked folded by the group and their own Collapsed flag cleared,
                    // so SkipTool hides them while the plate stands for them; a click on the plate
                    // clears the folded flag again.
                    groupedToolsRenderer.Tools.ForEach(t => t.CollapsedByGroup = true);
                    groupedToolsRenderer.Tools.ForEach(t => ((TradingToolViewBase)t).Collapsed = false);
                    // A hovered member is now hidden behind the plate, so hover is dropped.
                    if (groupedToolsRenderer.HasHover)
                    {
                        HoverTool = null;
                    }
                }
                else
                {
                    groupedToolsRenderer.Collapsed = false;
                }
            }

            gr.SmoothingMode = smoothingMode;
        }

        // Highlight and bind lines are reset every frame; with nothing hovered every tool draws
        // its bind lines.
        foreach (TradingToolViewBase tool in allSupportedTools)
        {
            tool.HighlightRequired = false;
            tool.DrawBindLines = HoverTool == null;
        }

        string groupId = null;
        IOrder bindOrder = null;
        var bindPosition = (Position)null;
        // The hovered tool decides what is highlighted: its position, or its order together with
        // that order's group id.
        if (HoverTool != null)
        {
            if (HoverTool is PositionTradingToolView hotT)
            {
                bindPosition = hotT.Position;
                hotT.DrawBindLines = true;
            }
            else if (HoverTool is OrderTradingToolView hoorT)
            {
                bindOrder = hoorT.Order;
                groupId = hoorT.Order.GroupId;
                hoorT.DrawBindLines = true;
            }
            else if (HoverTool is BracketTradingToolView hobrT)
            {
                if (hobrT.Order != null)
                {
                    bindOrder = hobrT.Order;
                }
                else if (hobrT.Position != null)
                {
                    bindPosition = hobrT.Position;
                }
                hobrT.DrawBindLines = true;
            }

            foreach (TradingToolViewBase tool in allSupportedTools)
            {
                if (tool is BracketTradingToolView hotBrT)
                {
                    // Bracket views light up when they belong to the hovered order or hovered
                    // position.
                    hotBrT.HighlightRequired = hotBrT.Order == bindOrder && bindOrder != null || hotBrT.Position == bindPosition && bindPosition != null;
                    hotBrT.DrawBindLines = hotBrT.HighlightRequired;
                }
                else if (tool is PositionTradingToolView hotpT)
                {
                    hotpT.HighlightRequired = hotpT.Position == bindPosition;
                    hotpT.DrawBindLines = hotpT.HighlightRequired;
                }
                else if (tool is OrderTradingToolView hotoT)
                {
                    // Orders in the hovered order's group are highlighted, but only the hovered
                    // order itself draws bind lines.
                    var isBindOrder = hotoT.Order == bindOrder;
                    var isSameGroup = false;
                    if (groupId != null)
                    {
                        isSameGroup = hotoT.Order.GroupId == groupId;
                    }

                    hotoT.HighlightRequired = isBindOrder || isSameGroup;
                    hotoT.DrawBindLines = isBindOrder;
                }
            }
        }
        #region drawing_tools

        var SelectionListToDraw = param.EvnorixChart.MainCashItemSeries;
        var orderedEnumartedCollection = tools.ToList();
        List<ToolView> highLight = new List<ToolView>();
        // Screen points are updated for every tool that is not skipped, hovered and highlighted
        // ones included; painting then runs ordinary tools first, highlighted ones next and the
        // hovered tool last, so emphasised tools end up on top.
        foreach (var t in orderedEnumartedCollection)
        {
            try
            {
                if (SkipTool(t, window: window))
                    continue;

                t.UpdateScreenPoints(window, SelectionListToDraw);

                if (t == HoverTool)
                    continue;
                if (t is TradingToolViewBase b && b.HighlightRequired)
                {
                    highLight.Add(t);
                    continue;
                }
                // The base class's highlighted tool is drawn in the highlighted pass and marked
                // for highlight.
                if (t == HightlightedTool)
                {
                    if (t is TradingToolViewBase bb)
                    {
                        bb.HighlightRequired = true;
                    }
                    highLight.Add(t);
                    continue;
                }
                t.Draw(gr, window, param);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
        foreach (var hl in highLight)
        {
            hl.Draw(gr, window, param);
        }

        HoverTool?.Draw(gr, window, param);

        // Expanded groups get connectors from each tool's right edge along its shifted row to a
        // column 5 px past the widest member, down to the real price row, then to the window's
        // right edge. With left alignment each member's column steps 5 px further right by index;
        // with right alignment all use a 4 px step. A group holding the hovered tool draws only
        // that tool's connector.
        foreach (var currentGroupedRenderer in currentGroupedToolsRenderers)
        {
            if (!currentGroupedRenderer.Collapsed)
            {
                int maxX = 0;
                foreach (var currTool2 in currentGroupedRenderer.Tools)
                {
                    maxX = Math.Max(maxX, currTool2.MaxX);
                }

                maxX += 5;
                var tmp = new PointF[4]
                {
                    new PointF(0, 0),
                    new PointF(0, 0),
                    new PointF(0, 0),
                    new PointF(0, 0)
                };
                for (int i2 = 0; i2 < currentGroupedRenderer.Tools.Count; i2++)
                {
                    if (!currentGroupedRenderer.HasHover || (currentGroupedRenderer.Tools[i2] == HoverTool))
                    {
                        var pen = currentGroupedRenderer.Tools[i2].PriceLinePen;
                        if (pen != null)
                        {
                            if (currentGroupedRenderer.Tools[i2].ShiftedYCoord != null)
                            {
                                int xshift = i2 * 5;
                                if (TradingToolsAlignment == TradingToolsAlignment.Right)
                                {
                                    xshift = 4;
                                }

                                tmp[0].X = currentGroupedRenderer.Tools[i2].MaxX + 1;
                                tmp[0].Y = currentGroupedRenderer.Tools[i2].ShiftedYCoord.Value - 1;
                                tmp[1].X = maxX + xshift;
                                tmp[1].Y = currentGroupedRenderer.Tools[i2].ShiftedYCoord.Value - 1;
                                tmp[2].X = maxX + xshift;
                                tmp[2].Y = currentGroupedRenderer.Tools[i2].OriginalYCoord;
                                tmp[3].X = r.Right;
                                tmp[3].Y = currentGroupedRenderer.Tools[i2].OriginalYCoord;
                                gr.DrawLines(pen, tmp);
                            }
                            else
                            {
                                // Members that were not shifted get a straight line from their
                                // right edge to the window's right edge at their price row.
                                gr.DrawLine(pen, currentGroupedRenderer.Tools[i2].MaxX + 1, currentGroupedRenderer.Tools[i2].OriginalYCoord, r.Right, currentGroupedRenderer.Tools[i2].OriginalYCoord);
                            }
                        }
                    }
                }
            }
        }

        try
        {
            // Link lines need orders shown; they are also skipped while a position or an order
            // with no group id is hovered.
            if (!ShowOrders)
            {
                return;
            }

            if ((bindOrder != null || bindPosition != null) && groupId == null)
                return;

            Dictionary<string, List<OrderTradingToolView>> orderTradeStyles = new();

            for (int i = 0; i < tools.Count; i++)
            {
                if (!(tools[i] is OrderTradingToolView orderTool))
                    continue;

                if (orderTool.Order == null)
                    continue;
                if (string.IsNullOrEmpty(orderTool.Order.GroupId))
                    continue;

                // While an order with a group id is hovered, only that group is linked.
                if (groupId != null && orderTool.Order.GroupId != groupId)
                    continue;

                if (SkipTool(orderTool))
                    continue;

                if (!orderTradeStyles.TryGetValue(orderTool.Order.GroupId, out var group2))
                {
                    orderTradeStyles[orderTool.Order.GroupId] = group2 = new();
                }

                group2.Add(orderTool);
            }

            // Right-aligned link ticks are placed relative to the clip's right edge.
            int maxSizeX = (int)gr.ClipBounds.Right;
            foreach (var groupToDraw in orderTradeStyles)
            {
                if (groupToDraw.Value.Count > 1)
                {
                    List<Point> linesPoints = new();
                    foreach (var orders in groupToDraw.Value)
                    {
                        // Each order's link point is one pixel above its drawn row, using the
                        // shifted row if grouping moved it.
                        var linkedY = orders.screenPoints[0][1] - 1;
                        ITradingToolVisualGroupingSupport groupingTool = orders;
                        if (groupingTool != null)
                        {
                            if (groupingTool.ShiftedYCoord != null) linkedY = groupingTool.ShiftedYCoord.Value - 1;
                        }


                        // Left alignment draws a 4 px tick starting 2 px in plus the offset; right
                        // alignment draws its tick near the right edge. One polyline then joins
                        // the tick points of the whole group.
                        if (TradingToolsAlignment == TradingToolsAlignment.Left)
                        {
                            linesPoints.Add(new Point(2 + roundedPatternRangeOffset, linkedY));
                            gr.DrawLine(TradingToolViewBase.bindLinePen, 2 + roundedPatternRangeOffset, linkedY, 6 + roundedPatternRangeOffset, linkedY);
                        }
                        else
                        {
                            linesPoints.Add(new Point(maxSizeX - 4 - 5 - roundedPatternRangeOffset, linkedY));
                            gr.DrawLine(TradingToolViewBase.bindLinePen, maxSizeX - 4 - 6 - roundedPatternRangeOffset, linkedY, maxSizeX - 8 - 5 - 4 - roundedPatternRangeOffset, linkedY);
                        }
                    }

                    gr.DrawLines(TradingToolViewBase.bindLinePen, linesPoints.ToArray());
                }
            }

        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }

        groupedToolsRenderers = currentGroupedToolsRenderers;
        #endregion drawing_tools
    }

    /// <summary>
    /// Measures one summary item without drawing it and queues its rectangle, texts and offsets;
    /// categories with no buy and no sell volume are skipped. Each measured width is trimmed by 3
    /// px, parts are separated by 4 px and 4 px more close the item. With start 100, end 110, count
    /// text 20 px and buy 30 px: 110 + 4 + 17 + 27 + 4 + 4 = 166, so the rectangle is 66 px wide
    /// and the next item starts at 169.
    /// </summary>
    private void DrawInfoPattern(Graphics gr, string countInfo, double BuyValue, double SellValue, Queue<TempBrushPair> pairQueue, Symbol symbol, int intScreenY, ref int currRenderingLocation, ref int locationStart)
    {
        if (BuyValue <= 0 && SellValue <= 0)
            return;

        var measurePair = new TempBrushPair();

        currRenderingLocation = currRenderingLocation + justificationWidth;
        measurePair.TextFontPositionOffset = (int)gr.MeasureString(countInfo, GroupedSummInfoBackgroundFont).Width - 3;
        currRenderingLocation = currRenderingLocation + measurePair.TextFontPositionOffset;
        if (BuyValue > 0)
        {
            measurePair.strBuyValue = symbol.FormatQuantity(BuyValue, Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType));
            measurePair.BuyFontPsitionOffset = (int)gr.MeasureString(measurePair.strBuyValue, GroupedSummInfoBackgroundFont).Width - 3;
            currRenderingLocation = currRenderingLocation + measurePair.BuyFontPsitionOffset;
            currRenderingLocation = currRenderingLocation + justificationWidth;
        }
        if (SellValue > 0)
        {
            measurePair.strSellValue = symbol.FormatQuantity(SellValue, Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType));
            measurePair.SellFontPsitionOffset = (int)gr.MeasureString(measurePair.strSellValue, GroupedSummInfoBackgroundFont).Width - 3;
            currRenderingLocation = currRenderingLocation + measurePair.SellFontPsitionOffset;
            currRenderingLocation = currRenderingLocation + justificationWidth;
        }

        currRenderingLocation = currRenderingLocation + justificationWidth;
        measurePair.backgroudInfoRectangle = new Rectangle(locationStart, intScreenY - 11, currRenderingLocation - locationStart, 17);
        pairQueue.Enqueue(measurePair);
        currRenderingLocation = currRenderingLocation + justificationWidthLeft;
        locationStart = currRenderingLocation;
    }

    /// <summary>
    /// Draws one queued item: dequeues the next rectangle, fills it with a border that switches to
    /// the highlight pen while the plate is hovered, then prints the count text, the buy volume in
    /// the buy colour and the sell volume in the sell colour. The first item drawn also gets the
    /// leading icon and shifts its content 10 px right. It skips exactly the categories
    /// DrawInfoPattern skipped, because both test the same volumes.
    /// </summary>
    private void DrawColoredInfoBytool(Graphics gr, string filterTextInfo, double BuyValue, double SellValue, Queue<TempBrushPair> pairStack, Symbol symbol, int intScreenY, bool hover, ref bool TextWasPrinted)
    {
        if (BuyValue <= 0 && SellValue <= 0)
            return;

        var tempQueue = pairStack.Dequeue();
        gr.DrawRoundedRectangle(tempQueue.backgroudInfoRectangle, 3, Strings.EmptySpace, GroupedSummInfoItemBackgroundBrush, Color.Empty, hover ? highlightedToolsBorderDrawPen : groupedToolsDrawPen, false, null, null, RectangleEdgeFilter.All, Point.Empty, 2, 0);

        var backgroudPointloc = tempQueue.backgroudInfoRectangle.Left;

        if (!TextWasPrinted)
        {
            string unicodedCounter = Strings.Series;
            gr.DrawString(unicodedCounter, Resources.Fonts.IconsFont12, Brushes.White, backgroudPointloc - 3, intScreenY + 3, infoStringFormat);
            backgroudPointloc += 10;
            TextWasPrinted = true;
        }
        backgroudPointloc = backgroudPointloc + justificationWidth;
        gr.DrawString(filterTextInfo, GroupedSummInfoBackgroundFont, GroupedSummInfoTextBrush, backgroudPointloc, intScreenY, infoStringFormat);
        backgroudPointloc = backgroudPointloc + tempQueue.TextFontPositionOffset;


        if (BuyValue > 0)
        {
            backgroudPointloc = backgroudPointloc + justificationWidth;
            gr.DrawString(tempQueue.strBuyValue, GroupedSummInfoBackgroundFont, GroupedSummInfoActiveBuyBrush, backgroudPointloc, intScreenY, infoStringFormat);

            backgroudPointloc = backgroudPointloc + tempQueue.BuyFontPsitionOffset;
        }

        if (SellValue > 0)
        {
            backgroudPointloc = backgroudPointloc + justificationWidth - 2;
            gr.DrawString(tempQueue.strSellValue, GroupedSummInfoBackgroundFont, GroupedSummInfoActiveSellBrush, backgroudPointloc, intScreenY, infoStringFormat);

            backgroudPointloc = backgroudPointloc + tempQueue.SellFontPsitionOffset;
        }
    }

    /// <summary>
    /// Counts and sums quantities per category for one group: positions by side, brackets as stop
    /// loss or take profit by side, and orders split into local or not and limit or other
    /// behaviour. Any side other than Buy counts as sell, and order views without an order are
    /// skipped.
    /// </summary>
    private GroupedInfoSummary CollectOcoButtonInfo(List<ITradingToolVisualGroupingSupport> collectToolRefs)
    {
        var info = new GroupedInfoSummary();

        foreach (var item in collectToolRefs)
        {
            if (item is PositionTradingToolView ts)
            {
                if (ts.Position.Side == Side.Buy)
                {
                    info.positionsBuyVolume += ts.Position.Quantity;
                }
                else
                {
                    info.positionsSellVolume += ts.Position.Quantity;
                }

                info.positionsCount++;
            }
            else if (item is BracketTradingToolView tsb)
            {
                if (tsb.isSl)
                {
                    if (tsb.Side == Side.Buy)
                    {
                        info.stopLossBuyVolume += tsb.TotalQuantity;
                    }
                    else
                    {
                        info.stopLossSellVolume += tsb.TotalQuantity;
                    }

                    info.stopLossCount++;
                }
                else
                {
                    if (tsb.Side == Side.Buy)
                    {
                        info.takeProfitBuyVolume += tsb.TotalQuantity;
                    }
                    else
                    {
                        info.takeProfitSellVolume += tsb.TotalQuantity;
                    }

                    info.takeProfitCount++;
                }
            }
            else if (item is OrderTradingToolView ots)
            {
                if (ots.Order == null)
                    continue;
                if (ots.Order is LocalOrder)
                {
                    if (ots.Order.OrderType.Behavior == OrderTypeBehavior.Limit)
                    {
                        if (ots.Order.Side == Side.Buy)
                        {
                            info.localLimitBuyVolume += ots.Order.TotalQuantity;
                        }
                        else
                        {
                            info.localLimitSellVolume += ots.Order.TotalQuantity;
                        }

                        info.localLimitOrdersCount++;
                    }
                    else
                    {
                        if (ots.Order.Side == Side.Buy)
                        {
                            info.localOtherBuyVolume += ots.Order.TotalQuantity;
                        }
                        else
                        {
                            info.localOtherSellVolume += ots.Order.TotalQuantity;
                        }

                        info.localOtherOrdersCount++;
                    }
                }
                else
                {
                    if (ots.Order.OrderType.Behavior == OrderTypeBehavior.Limit)
                    {
                        if (ots.Order.Side == Side.Buy)
                        {
                            info.limitBuyVolume += ots.Order.TotalQuantity;
                        }
                        else
                        {
                            info.limitSellVolume += ots.Order.TotalQuantity;
                        }

                        info.limitOrdersCount++;
                    }
                    else
                    {
                        if (ots.Order.Side == Side.Buy)
                        {
                            info.otherBuyVolume += ots.Order.TotalQuantity;
                        }
                        else
                        {
                            info.otherSellVolume += ots.Order.TotalQuantity;
                        }

                        info.otherOrdersCount++;
                    }
                }
            }
        }

        return info;
    }

    /// <summary>
    /// Cursor tracking is turned off while the last mouse position lies over a group summary plate
    /// from the last frame.
    /// </summary>
    public override bool AllowTrackCursor
    {
        get
        {
            var ret = base.AllowTrackCursor;
            if (ret && groupedToolsRenderers != null && Chart.lastMouseMoveArgs != null)
            {
                foreach (var renderer in groupedToolsRenderers)
                {
                    if (renderer.Rectangle.Contains(Chart.lastMouseMoveArgs.Location))
                    {
                        return false;
                    }
                }
            }
            return ret;
        }
    }
    /// <summary>
    /// Measurements carried from DrawInfoPattern to DrawColoredInfoBytool for one summary item, so
    /// both use the same rectangle and text widths.
    /// </summary>
    class TempBrushPair
    {
        public Rectangle backgroudInfoRectangle;
        public string strBuyValue;
        public string strSellValue;
        public int BuyFontPsitionOffset;
        public int SellFontPsitionOffset;
        public int TextFontPositionOffset;
    }
    private NativeMenuItem MakeModifyPriceToNativeMenuItem(IOrder order)
    {
        NativeMenuItem menuItem = new BreakEvenChartCommand(order, 1, Chart.SendingSource).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close);
        menuItem.Text = Strings.ModifyOrderPrice;
        return menuItem;
    }
    private NativeMenuItem MakeModifyQuantityToNativeMenuItem(IOrder order)
    {
        NativeMenuItem menuItem = new BreakEvenChartCommand(order, -1, Chart.SendingSource).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close);
        menuItem.Text = Strings.ModifyOrderQuantity;
        return menuItem;
    }
    /// <summary>
    /// Callback for the lookup by cached ID: a found plugin is refilled with the last click's
    /// parameters and brought to the front; if it no longer exists a new one is opened.
    /// </summary>
    void ShowQuickOE(IPlugin plugin)
    {
        if (plugin != null)
        {
            UpdateCachedPluginID(plugin);
            plugin.Window.BringToFront();
        }
        else
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = ApplicationPlugins.PlaceOrderConfirm,
                CommandCallback = UpdateCachedPluginID
            });
        }
    }
    #region Continue multiple placement
    /// <summary>
    /// Runs after a direct placement: mouse trading is switched off unless exactly Alt is held or
    /// continuous multiple mode is on, in which case the chart is told the action was continued.
    /// </summary>
    private void ContinueMultiplePlacementAction()
    {
        if (Chart.ModifierKeys.ModifierKeys != NativeModifierKeys.Alt && !ContinuousMultiplePlacementMode)
        {
            Chart.CommandProcessor.ExecuteCommand(new MouseTradingChartCommand(Chart, false));
        }
        else
        {
            Chart.ActionWasContinuedByPressedCTRL = true;
        }
    }
    #endregion
    #region Comparer helpers

    /// <summary>
    /// The predicates select the settings item that matches the current state; First throws when
    /// none matches, so each item list must cover every possible value.
    /// </summary>
    private bool selectionPredicate(SelectItem t)
    {
        return (int)t.Value == (ContinuousMultiplePlacementMode ? 1 : 0);
    }
    private bool alignmentPredicate(SelectItem t)
    {
        return ((int)t.Value == (int)TradingToolsAlignment);
    }
    private bool groupingPredicate(SelectItem t)
    {
        return ((int)t.Value == (int)TradingToolsGroupingMode);
    }
    void OnShowAllTradesClicked()
    {
        ShowTradeBillets = !ShowTradeBillets;
    }
    /// <summary>
    /// The reset is given the current alignment so tools return to the layout that alignment
    /// expects.
    /// </summary>
    void ResetGroupedState(ITradingToolVisualGroupingSupport tool)
    {
        tool.ResetGroupState(this.TradingToolsAlignment);
    }
    /// <summary>
    /// One trade marker's screen point for the trade connection lines, with the trade time used for
    /// ordering and the parent view used for the collapsed check.
    /// </summary>
    class GroupedUserModifyLine
    {
        public int point1X;
        public int point1Y;
        public string positionId;
        public Side Side;
        public DateTime DateTime;
        public bool IsActive;
        public UserTradeTradingToolView ParentTool;
    }
    /// <summary>
    /// Orders by trade time only; List.Sort is not stable, so trades with equal times keep no
    /// defined order.
    /// </summary>
    class GroupedUserModifyLineSortComparer : IComparer<GroupedUserModifyLine>
    {
        public static GroupedUserModifyLineSortComparer Instance = new GroupedUserModifyLineSortComparer();

        public int Compare(GroupedUserModifyLine x, GroupedUserModifyLine y)
        {
            return DateTime.Compare(x.DateTime, y.DateTime);
        }
    }
    /// <summary>
    /// Sorts descending by the first point's Y value, then puts position views before other views,
    /// then ascending by the first point's X value; for example a position and an order at the same
    /// price place the position first.
    /// </summary>
    class ToolPriceComparer : IComparer<ToolView>
    {
        public int Compare(ToolView x, ToolView y)
        {
            int d = 0;
            {
                if (x.dataCacheTool != null && y.dataCacheTool != null)
                {
                    var xscreenScalarDiff = x.dataCacheTool.Points[0][1] - y.dataCacheTool.Points[0][1];
                    if (xscreenScalarDiff > 0)
                    {
                        return -1;
                    }

                    if (xscreenScalarDiff < 0)
                    {
                        return 1;
                    }
                }
            }
            if (d != 0)
                return d;
            // positions first
            d = (x as PositionTradingToolView == null ? 1 : 0) - (y as PositionTradingToolView == null ? 1 : 0);
            if (d != 0)
                return d;

            var yscreenScalarDiff = x.dataCacheTool.Points[0][0] - y.dataCacheTool.Points[0][0];
            if (yscreenScalarDiff > 0)
            {
                return 1;
            }

            if (yscreenScalarDiff < 0)
            {
                return -1;
            }

            return 0;
        }
    }
    /// <summary>
    /// One run of colliding tools from a single DrawAllTools pass: members in top-to-bottom order,
    /// whether one is hovered, whether it is drawn collapsed and the plate rectangle used for
    /// clicks.
    /// </summary>
    class GroupedToolsRenderer
    {
        public bool HasHover = false;
        private bool collapsed = false;
        List<ITradingToolVisualGroupingSupport> tools = new List<ITradingToolVisualGroupingSupport>();
        private Rectangle rect;
        public void Append(ITradingToolVisualGroupingSupport tool, bool hasHover)
        {
            tools.Add(tool);
            if (hasHover)
                HasHover = true;
            // Adding a tool also switches it into group state.
            tool.InitiateGroupState();
        }
        public bool Collapsed
        {
            get => collapsed;
            set => collapsed = value;
        }
        public Rectangle Rectangle
        {
            get => rect;
            set => rect = value;
        }
        public List<ITradingToolVisualGroupingSupport> Tools => tools;
    }
    /// <summary>
    /// Totals for a collapsed plate: one count and one buy and one sell quantity per category, all
    /// starting at zero for each group.
    /// </summary>
    class GroupedInfoSummary
    {
        public int positionsCount;
        public int limitOrdersCount;
        public int otherOrdersCount;
        public int localLimitOrdersCount;
        public int localOtherOrdersCount;
        public int stopLossCount;
        public int takeProfitCount;
        public double positionsBuyVolume;
        public double limitBuyVolume;
        public double otherBuyVolume;
        public double localLimitBuyVolume;
        public double localOtherBuyVolume;
        public double stopLossBuyVolume;
        public double takeProfitBuyVolume;

        public double positionsSellVolume;
        public double limitSellVolume;
        public double otherSellVolume;
        public double localLimitSellVolume;
        public double localOtherSellVolume;
        public double stopLossSellVolume;
        public double takeProfitSellVolume;
    }
    #endregion
}
