/*
 * Draws one order on a chart as a draggable plate and turns mouse actions on it into order
 * changes. The constructor builds a tradingObjectController that holds the plate's hover, capture,
 * collapse and error state. Draw places that plate each frame, adds price-scale markers and draws
 * any multiple stop-loss and take-profit brackets. A drag runs ProcessMoveStart, then
 * ProcessNewPosition on each move, then ProcessMoveFinish. The last step builds a
 * ModifyOrderRequestParameters and asks for confirmation, with cancel and reset delegates that
 * undo the preview. The movingPrice and confirmingPrice fields use -1 to mean unset, and drawing
 * and moving both read them. OCO linking through a context menu and visual grouping with other
 * tools are handled here too.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.LocalOrders;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Plugins.ChartTradingTools.Controls;

namespace 넎;

partial class OrderTradingToolView : TradingToolViewBase, ITradingToolVisualGroupingSupport
{
    /// <summary>
    /// The item as passed in. The order field below is the same object cast to IOrder and is null
    /// when the item is not an order; in that case the constructor builds no controller.
    /// </summary>
    protected readonly ITradingObject tradingObject;
    public IOrder order;
    /// <summary>
    /// Found in ProcessMoveStart by the order id plus a "_TP" or "_SL" suffix. ProcessNewPosition
    /// shifts these tools along while the order body is dragged. Each is null when the order has no
    /// such bracket.
    /// </summary>
    public OrderTools.SlTpTradingTool takeProfitTool;
    public OrderTools.SlTpTradingTool stopLossTool;
    protected const int IconOffset = 8;
    /// <summary>
    /// Set while a drag or a cancel command is in progress. IsSelectCheck and IsSelectCheckForMove
    /// return false while it is set, so the plate ignores hits until it is cleared.
    /// </summary>
    private bool tradeWasModified;
    /// <summary>
    /// Hit areas for the SL and TP handles. GetCurrentSelection tests them after the info area and
    /// before the remove button.
    /// </summary>
    protected Rectangle slRect;
    protected Rectangle tpRect;
    /// <summary>
    /// Set by ProcessMoveFinish when an SL or TP drag produced a request. ResetMouse then clears
    /// the controller's current SL or TP price even though a bracket exists.
    /// </summary>
    protected bool slPriceChanged;
    protected bool tpPriceChanged;
    protected IGetOrderParameters orderParametersProvider;
    /// <summary>
    /// Computed once in the constructor, so a rule change after construction does not reach this
    /// view. AllowModify and the quantity editor in HandleMouseDown both require it.
    /// </summary>
    private bool modifyAllowedByRules;
    private readonly TradingToolBaseStyle toolStyle;
    private readonly BracketsTradingToolStyle bracketsStyle;
    /// <summary>
    /// One instance is reused for every bracket that Draw paints in the multiple SL/TP loop. After
    /// the loops its Rectangle holds the bounds of the last bracket drawn, and the vertical binding
    /// line takes its X from there.
    /// </summary>
    private readonly InfoRectangleController slTpInfoRectangle;
    /// <summary>
    /// Taken from the selection when a move finishes; ResetModification sets it back to None.
    /// </summary>
    protected ToolSelectionType mouseDownSelection;
    /// <summary>
    /// Y position assigned by visual grouping. When it is set and no drag is running, Draw places
    /// the plate here instead of at the order's own price.
    /// </summary>
    private int? shiftedYCoord;

    /// <summary>
    /// Returns false when there is no order; otherwise it asks TradingOperations on every read, so
    /// the answer follows the current trading state.
    /// </summary>
    protected virtual bool AllowCancelOrder
    {
        get
        {
            if (order == null)
                return false;

            return TradingOperations.IsAllowed(TradingOperation.OrderCancel,
                new TradingOperationParameters { Order = order }).Status == TradingOperationStatus.OK;
        }
    }

    /// <summary>
    /// A collapsed plate cannot be dragged. Both the rules check cached at construction and a live
    /// OrderModify check must pass.
    /// </summary>
    protected virtual bool AllowModify
    {
        get
        {
            if (Collapsed)
                return false;

            if (order == null || !modifyAllowedByRules)
                return false;

            return TradingOperations.IsAllowed(TradingOperation.OrderModify,
                new TradingOperationParameters { Order = order }).Status == TradingOperationStatus.OK;
        }
    }

    protected virtual bool AllowTP => tradingObjectController.AllowTP;
    protected virtual bool AllowSL => tradingObjectController.AllowSL;

    /// <summary>
    /// False here; the property is virtual, so a derived view can allow closing.
    /// </summary>
    protected virtual bool AllowClosePosition => false;

    /// <summary>
    /// The collapsed state lives in the controller, so the controller's own drawing and this view's
    /// checks always agree.
    /// </summary>
    public override bool Collapsed
    {
        get => tradingObjectController.IsCollapsed;
        set => tradingObjectController.IsCollapsed = value;
    }

    public override bool Hovered => tradingObjectController.IsHovered;

    /// <summary>
    /// Falls back to a fixed string from g.qf when there is no order.
    /// </summary>
    public override string ID => order?.Id ?? g.qf.냴냔();

    /// <summary>
    /// Stop, TrailingStop and StopLimit orders are placed on the chart by their trigger price, and
    /// every other behavior uses Price. For example, a StopLimit order with trigger 100 and limit
    /// 99.5 reports 100.
    /// </summary>
    public override double Price => order.OrderType is { Behavior: OrderTypeBehavior.Stop } || order.OrderType is { Behavior: OrderTypeBehavior.TrailingStop }
                                                                                            || order.OrderType is { Behavior: OrderTypeBehavior.StopLimit } ?
        order.TriggerPrice :
        order.Price;

    /// <summary>
    /// Raw price under the cursor during a body drag, or -1 when no drag is running. Draw shows it
    /// rounded to the symbol's tick size.
    /// </summary>
    protected double movingPrice = -1;

    /// <summary>
    /// Rounded target price kept from the end of a drag until the confirmation is answered. Draw
    /// prefers it over movingPrice, so the plate stays at the new price while the dialog is open.
    /// ResetLinkedTools sets it back to -1.
    /// </summary>
    protected double confirmingPrice = -1;

    /// <summary>
    /// Price that a dragged SL or TP is checked against in ProcessNewPosition. It is virtual so a
    /// derived view can compare against a different price.
    /// </summary>
    public virtual double SlTpComparePrice => Price;
    protected int movingYCoord = -1;

    /// <summary>
    /// The setter also passes the flag to the controller, so the plate and the view highlight
    /// together.
    /// </summary>
    public override bool HighlightRequired
    {
        get => base.HighlightRequired;
        set
        {
            base.HighlightRequired = value;
            tradingObjectController.HighlightRequired = value;
        }
    }
    public bool TradeWasModified
    {
        get => tradeWasModified;
        set => tradeWasModified = value;
    }

    /// <summary>
    /// False when there is no renderer, and false when the renderer has ShowOrders turned off.
    /// </summary>
    public override bool Visible => myRenderer is { ShowOrders: true };
    protected virtual bool AlreadyHasTP => order?.TakeProfit != null;
    protected virtual bool AlreadyHasSL => order?.StopLoss != null;

    /// <summary>
    /// Height of the controller plate. It centers the plate on its price line, sizes the bracket
    /// plates and offsets the quantity editor.
    /// </summary>
    public int Heigth => tradingObjectController.Height;
    /// <summary>
    /// When false, AddPricePointer adds no price-scale marker. ResetGroupState sets it back to
    /// true.
    /// </summary>
    private bool drawPointer = true;
    /// <summary>
    /// The steps run in a fixed order: the rules check comes first, then the controller is built,
    /// initialized and themed before its events are subscribed, and Updated seeds the data point
    /// used for screen placement. OnThemeChanged at the end runs even when the item is not an
    /// order.
    /// </summary>
    public OrderTradingToolView(ITradingObject item, IGetOrderParameters getOrderParameters, ChartTradingToolsRenderer renderer, TradingToolBaseStyle style, BracketsTradingToolStyle bracketsToolStyle)
    {
        tradingObject = item;
        order = item as IOrder;
        orderParametersProvider = getOrderParameters;
        myRenderer = renderer;
        // The && short-circuits, so the rules manager is never called with a null order.
        modifyAllowedByRules = order != null &&
                    Core.Instance.RulesManager.IsAllowed(g.qf.낤낰(), order.Account, order.Symbol, order.OrderType).Status == TradingOperationStatus.OK;
        toolStyle = style;
        bracketsStyle = bracketsToolStyle;
        slTpInfoRectangle = new InfoRectangleController();
        if (order != null)
        {
            // Local orders are passed through the LocalOrder constructor overload, and all other
            // orders through the IOrder one.
            tradingObjectController = order is LocalOrder localOrder ?
                new OrderTradingObjectControl(localOrder, myRenderer, style, bracketsStyle) :
                new OrderTradingObjectControl(order, myRenderer, style, bracketsStyle);
            tradingObjectController.Initialize();
            tradingObjectController.OnThemeChanged();
            tradingObjectController.OnClose += OnCloseRequested;
            tradingObjectController.OnOCOContextMenu += OnOcoContextMenu;
            // Restricts dragging to the Y axis, so a drag changes only the price and never the
            // time.
            movingType = MovingType.OnlyY;
            Updated();
        }

        OnThemeChanged();
    }

    /// <summary>
    /// Writes the order's last update time in ticks as X and the effective Price as Y into the
    /// first data point. When no drag is running, it also clears leftover move state, so an
    /// incoming order update snaps the plate back to the order's real price.
    /// </summary>
    public override void Updated()
    {
        if (order == null)
            return;
        dataCacheTool.Points[0][0] = order.LastUpdateTime.Ticks;
        dataCacheTool.Points[0][1] = Price;

        if (!movement.IsMoving)
            CancelMoving();
    }

    /// <summary>
    /// Finishes the base move, then clears the mouse and preview state, then clears the modified
    /// flag, so hit tests work again.
    /// </summary>
    public override void CancelMoving()
    {
        base.ProcessMoveFinish();
        ResetMouse();
        TradeWasModified = false;
    }

    /// <summary>
    /// Returns four entries: remaining quantity in lots or units as the application setting
    /// chooses, time in force with expiration, price and type abbreviation. The abbreviation is
    /// null when the order has no type. Only the Stop behavior shows the trigger price here, while
    /// Price also uses it for TrailingStop and StopLimit. Draw appends the displayed price as a
    /// fifth entry.
    /// </summary>
    public override List<string> DescriptionText()
    {
        var description = new List<string>
    {
        order.Symbol.FormatQuantity(order.RemainingQuantity, Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType)),
        order.TimeInForce.Format(order.ExpirationTime),
        order.Symbol.FormatPrice(order.OrderType is { Behavior: OrderTypeBehavior.Stop } ? order.TriggerPrice : order.Price),
        order.OrderType?.Abbreviation
    };
        return description;
    }

    public override void Draw(Graphics gr, ChartWindow window, ChartRendererDrawingAdvancedParams param)
    {
        if (myRenderer == null)
            return;

        // These are exact type checks, so a subclass other than these two types is never hidden by
        // them.
        if ((!myRenderer.ShowPositions) && GetType() == typeof(PositionTradingToolView))
            return;

        if ((!myRenderer.ShowOrders) && GetType() == typeof(OrderTradingToolView))
            return;

        if (tradingObject == null)
            return;

        // Horizontal limits of the area being painted; alignment and the bracket price lines use
        // them.
        var minX = (int)gr.ClipBounds.Left;
        var maxX = (int)gr.ClipBounds.Right;

        var calculatedX = screenPoints[0][0];

        if (calculatedX < minX + 9)
            calculatedX = minX + 9;
        // Offset from the chart edge as a percentage of the window width. For example, 5 percent
        // of an 800 px window is 40 px.
        var tradingToolsOffsetPx = (int)(toolStyle.OffsetPercentage / 100.0 * window.ClientRectangle.Width);

        // Left alignment puts X at the clip's left edge plus 15 plus the offset. Right alignment
        // subtracts the plate width, or 10 when the plate has no width yet, then 10 more and the
        // offset. For example, with maxX 1000, width 120 and offset 40, X is 830.
        if (myRenderer.TradingToolsAlignment == TradingToolsAlignment.Left)
            calculatedX = minX + 15 + tradingToolsOffsetPx; //10 - width SL\TP collapse, 5 - distance between SL\TP collapse and OCO
        else
            calculatedX = maxX - (tradingObjectController.Rectangle.Width > 0 ? tradingObjectController.Rectangle.Width : 10) - 10 - tradingToolsOffsetPx;

        // The plate's center Y sits two pixels above the price point.
        int screenCoord2 = screenPoints[0][1] - 2;

        // The grouping shift applies only while no drag is running, so a dragged plate follows the
        // cursor and not its group slot.
        if (((ITradingToolVisualGroupingSupport)this).ShiftedYCoord != null && movingPrice == -1D)
        {
            screenCoord2 = ((ITradingToolVisualGroupingSupport)this).ShiftedYCoord.Value - 1;
        }

        // The priority is confirming price, then moving price, then the order's Price. Both
        // preview prices are rounded to the tick size, and they stay raw when there is no order.
        double displayedPrice;
        if (confirmingPrice != -1D)
            displayedPrice = order?.Symbol.RoundPriceToTickSize(confirmingPrice) ?? confirmingPrice;
        else if (movingPrice != -1D)
            displayedPrice = order?.Symbol.RoundPriceToTickSize(movingPrice) ?? movingPrice;
        else
            displayedPrice = Price;

        // When the plate's point is outside the painted area, the plate is marked invisible, so
        // the hit tests return false. If grouping shifted it off screen but the real price Y is
        // still visible, the price marker is added anyway, so the scale still shows the order's
        // price.
        if (!gr.ClipBounds.Contains(calculatedX, screenCoord2))
        {
            VisibleInCurrentView = false;

            if (((ITradingToolVisualGroupingSupport)this).ShiftedYCoord != null)
            {
                if (gr.ClipBounds.Contains(calculatedX, screenPoints[0][1] - 2))
                {
                    AddPricePointer(param, displayedPrice);
                }
            }
            return;
        }

        VisibleInCurrentView = true;

        // The plate is drawn only in a trading context. Smoothing is turned off for pixel-exact
        // edges and then restored for the code that draws after it.
        if (!param.EvnorixChart.EvnorixChartTradingToolsRenderer.NotTradingContext)
        {
            var oldSmoothingMode = gr.SmoothingMode;
            gr.SmoothingMode = SmoothingMode.None;

            var description = DescriptionText();
            if (order != null)
                description.Add(order.Symbol.FormatPrice(displayedPrice));


            tradingObjectController.SetDescription(description);
            // The plate's left edge is 8 px left of X, and the plate is centered vertically on the
            // price Y.
            tradingObjectController.Location = new Point(calculatedX - 8, screenCoord2 - tradingObjectController.Height / 2);
            tradingObjectController.Draw(gr, window);
            gr.SmoothingMode = oldSmoothingMode;
        }

        // With left alignment, a 5 px stub runs left of the plate, then a vertical leg runs toward
        // each bracket. For Buy the TP leg goes up and the SL leg goes down; for Sell they swap,
        // which matches where each bracket lies against the price for that side.
        if (myRenderer.TradingToolsAlignment == TradingToolsAlignment.Left)
        {
            if (bracketsStyle.HasVisible)
            {
                if ((AlreadyHasSL || AlreadyHasTP) && DrawBindLines)
                {
                    gr.DrawLine(bindLinePen,
                        tradingObjectController.Rectangle.Left - 5, screenCoord2,
                        tradingObjectController.Rectangle.Left, screenCoord2);

                    if (tradingObject.Side == Side.Buy)
                    {
                        if (AlreadyHasTP && DrawTpLine)
                            gr.DrawLine(bindLinePen,
                                tradingObjectController.Rectangle.Left - 5, screenCoord2,
                                tradingObjectController.Rectangle.Left - 5, tradingObjectController.Rectangle.Top - 5);

                        if (AlreadyHasSL && DrawSlLine)
                            gr.DrawLine(bindLinePen,
                                tradingObjectController.Rectangle.Left - 5, screenCoord2,
                                tradingObjectController.Rectangle.Left - 5, tradingObjectController.Rectangle.Bottom + 5);
                    }
                    else
                    {
                        if (AlreadyHasTP && DrawTpLine)
                            gr.DrawLine(bindLinePen,
                                tradingObjectController.Rectangle.Left - 5, screenCoord2,
                                tradingObjectController.Rectangle.Left - 5, screenCoord2 + tradingObjectController.Rectangle.Height / 2 + 6);

                        if (AlreadyHasSL && DrawSlLine)
                            gr.DrawLine(bindLinePen,
                                tradingObjectController.Rectangle.Left - 5, screenCoord2,
                                tradingObjectController.Rectangle.Left - 5, screenCoord2 - tradingObjectController.Rectangle.Height / 2 + 6);
                    }
                }
            }
        }
        else
        {
            // With right alignment only an 8 px horizontal stub is drawn right of the plate, and
            // no vertical legs.
            if (bracketsStyle.HasVisible)
            {
                if (AlreadyHasSL || AlreadyHasTP)
                {
                    if (DrawBindLines)
                    {
                        gr.DrawLine(bindLinePen,
                            tradingObjectController.Rectangle.Right + 1, screenCoord2 + 1,
                            tradingObjectController.Rectangle.Right + 9, screenCoord2 + 1);
                    }
                }
            }
        }

        // An exception while drawing the brackets is logged, and the order's own price marker is
        // still added after it.
        try
        {
            if (!Collapsed && order != null)
            {
                // Runs only when the order has more than one SL or more than one TP item, so at
                // least two brackets are drawn. An order with single brackets skips this block.
                if (order.StopLossItems.Length > 1 || order.TakeProfitItems.Length > 1)
                {
                    // The min and max start at the integer extremes and shrink to the topmost and
                    // bottommost bracket Y, and the vertical binding line spans that range.
                    int minBindingLinesCoord = int.MaxValue;
                    int maxBindingLinesCoord = int.MinValue;

                    for (int i = 0; i < order.StopLossItems.Length; i++)
                    {
                        // Passes the plate's left edge as the bracket X for left alignment, maxX
                        // as the far end of the bracket price line, and the plate's right edge
                        // plus one as the edge for right alignment.
                        DrawSlTpItem(gr, window, param, order.StopLossItems[i], calculatedX - 8, maxX,
                            true, tradingObjectController.Rectangle.Right + 1, out int bindingLineCoord);

                        minBindingLinesCoord = Math.Min(minBindingLinesCoord, bindingLineCoord);
                        maxBindingLinesCoord = Math.Max(maxBindingLinesCoord, bindingLineCoord);
                    }

                    for (int i = 0; i < order.TakeProfitItems.Length; i++)
                    {
                        DrawSlTpItem(gr, window, param, order.TakeProfitItems[i], calculatedX - 8, maxX,
                            false, tradingObjectController.Rectangle.Right + 1, out int bindingLineCoord);

                        minBindingLinesCoord = Math.Min(minBindingLinesCoord, bindingLineCoord);
                        maxBindingLinesCoord = Math.Max(maxBindingLinesCoord, bindingLineCoord);
                    }

                    // The vertical line joining all bracket stubs sits 5 px left of the last drawn
                    // info rectangle for left alignment, or 9 px right of it otherwise.
                    if (myRenderer.TradingToolsAlignment == TradingToolsAlignment.Left)
                    { 
                        gr.DrawLine(bindLinePen,
                            slTpInfoRectangle.Rectangle.Left - 5, minBindingLinesCoord,
                            slTpInfoRectangle.Rectangle.Left - 5, maxBindingLinesCoord);
                    }
                    else
                    {
                        gr.DrawLine(bindLinePen,
                            slTpInfoRectangle.Rectangle.Right + 9, minBindingLinesCoord,
                            slTpInfoRectangle.Rectangle.Right + 9, maxBindingLinesCoord);
                    }
                }
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }

        // The order's own marker is added after the bracket markers.
        AddPricePointer(param, displayedPrice);
    }

    /// <summary>
    /// Adds a marker only when the style enables price-scale markers and grouping has not turned
    /// them off. A collapsed plate shows its marker only while hovered. The label is formatted from
    /// the real price, but for Relative or Log series the marker's position uses the converted
    /// value, so it lands where that series plots the price.
    /// </summary>
    private void AddPricePointer(ChartRendererDrawingAdvancedParams param, double price)
    {
        if (toolStyle.ShowPriceScaleMarker && DrawPointer)
        {
            if (!tradingObjectController.IsCollapsed || tradingObjectController.IsHovered)
            {
                var priceLineText = tradingObject.Symbol.FormatPrice(price);

                switch (param.EvnorixChart.cashItemSeriesSettings.DataType)
                {
                    case ChartCashItemSeriesDataType.Relative:
                        price = param.EvnorixChart.cashItemSeriesSettings.relativeDataConverter.Calculate(price);
                        break;
                    case ChartCashItemSeriesDataType.Log:
                        price = param.EvnorixChart.cashItemSeriesSettings.logDataConverter.Calculate(price);
                        break;
                    case ChartCashItemSeriesDataType.Absolute:
                        break;
                }

                param.DrawPointers.Add(new DrawPricePointer(DrawPricePointerTypeEnum.VisualTrading, price, GetPriceScaleMarkerBrush(), GetPriceScaleMarkerFontBrush(),
                priceLineText));
            }
        }
    }


    /// <summary>
    /// An order in an OCO group, meaning a non-empty GroupId, gets the limit brush when it is a
    /// Limit order and the stop brush for every other behavior, but only with a style that
    /// separates OCO colors. Otherwise the side decides, and any side other than Buy gets the sell
    /// brush.
    /// </summary>
    public virtual SolidBrush GetPriceScaleMarkerBrush()
    {
        if (!string.IsNullOrEmpty(order?.GroupId))
        {
            if (toolStyle is 냣.OrderTradingToolStyle { IsSeparateOCOColors: true } ocoStyle)
            {
                if (order.OrderType.Behavior != OrderTypeBehavior.Limit)
                {
                    return ocoStyle.StopPriceScaleMarkerBrush;
                }
                else
                {
                    return ocoStyle.LimitPriceScaleMarkerBrush;
                }
            }
        }

        if (tradingObject.Side != Side.Buy)
            return toolStyle.SellPriceScaleMarkerBrush;
        return toolStyle.BuyPriceScaleMarkerBrush;
    }

    /// <summary>
    /// Uses the same choice as GetPriceScaleMarkerBrush for the marker's text brush, so a marker's
    /// fill and text always come from the same color set.
    /// </summary>
    public virtual SolidBrush GetPriceScaleMarkerFontBrush()
    {
        if (!string.IsNullOrEmpty(order?.GroupId))
        {
            if (toolStyle is 냣.OrderTradingToolStyle { IsSeparateOCOColors: true } ocoStyle)
            {
                if (order.OrderType.Behavior != OrderTypeBehavior.Limit)
                {
                    return ocoStyle.StopPriceScaleMarkerFontBrush;
                }
                else
                {
                    return ocoStyle.LimitPriceScaleMarkerFontBrush;
                }
            }
        }

        if (tradingObject.Side != Side.Buy)
            return toolStyle.SellPriceScaleMarkerFontBrush;
        return toolStyle.BuyPriceScaleMarkerFontBrush;
    }

    /// <summary>
    /// Treats each bracket's Price as a count of ticks from the order price. The base price uses
    /// the same confirming, moving, Price priority as Draw, so brackets move with the plate while
    /// it is dragged. It returns the bracket's screen Y through slTpScreenCoord2.
    /// </summary>
    private void DrawSlTpItem(Graphics g,
        ChartWindow window,
        ChartRendererDrawingAdvancedParams param,
        SlTpHolder price,
        int offsetX,
        int offsetYX,
        bool slLine,
        int idealMaxX,
        out int slTpScreenCoord2)
    {
        double basePrice = confirmingPrice != -1d ? confirmingPrice : movingPrice != -1d ? movingPrice : Price;
        // For example, for a Buy order at 100 with tick size 0.25 and an offset of 8 ticks, the SL
        // is 98 and the TP is 102; for Sell the two directions swap.
        double offsetValue = price.Price * tradingObject.Symbol.TickSize;
        double slTpPrice;
        if (order.Side == Side.Buy)
        {
            slTpPrice = slLine ? basePrice - offsetValue : basePrice + offsetValue;
        }
        else
        {
            slTpPrice = slLine ? basePrice + offsetValue : basePrice - offsetValue;
        }

        // The converted value sets the screen position and the marker position, and the marker
        // label still shows the unconverted bracket price.
        double priceScaleMarkerPrice = slTpPrice;
        switch (param.EvnorixChart.cashItemSeriesSettings.DataType)
        {
            case ChartCashItemSeriesDataType.Relative:
                priceScaleMarkerPrice = param.EvnorixChart.cashItemSeriesSettings.relativeDataConverter.Calculate(priceScaleMarkerPrice);
                break;
            case ChartCashItemSeriesDataType.Log:
                priceScaleMarkerPrice = param.EvnorixChart.cashItemSeriesSettings.logDataConverter.Calculate(priceScaleMarkerPrice);
                break;
            case ChartCashItemSeriesDataType.Absolute:
                break;
        }

        slTpScreenCoord2 = (int)Math.Round(window.PointsConverter.GetScreenY(priceScaleMarkerPrice));

        SlTpTradingToolStyle style = slLine ? bracketsStyle.StopLoss : bracketsStyle.TakeProfit;

        // The label prefix depends on slLine, followed by the offset and the quantity of this
        // bracket item.
        slTpInfoRectangle.Text = $"{(slLine ? global::g.qf.낭냈() : global::g.qf.낭낳())}{(global::g.qf.냝())}{tradingObject.Symbol.FormatOffset(price.Price, global::g.qf.낣낫())} / {tradingObject.Symbol.FormatQuantity(price.Quantity, true)}";

        // With left alignment the plate starts at offsetX. Otherwise it is right-aligned so its
        // measured text ends 7 px before idealMaxX. In both cases it is centered on the bracket Y.
        if (myRenderer.TradingToolsAlignment == TradingToolsAlignment.Left)
        {
            slTpInfoRectangle.Location = new Point(offsetX, slTpScreenCoord2 - slTpInfoRectangle.Rectangle.Height / 2 - 1);
        }
        else
        {
            slTpInfoRectangle.Location = new Point(idealMaxX - (int)g.MeasureString(slTpInfoRectangle.Text, bracketsStyle.FontsProvider.TextFont).Width - 7,
                                                slTpScreenCoord2 - slTpInfoRectangle.Rectangle.Height / 2 - 1);
        }

        // Passing Heigth makes bracket plates the same height as the order plate.
        slTpInfoRectangle.Draw(g,
            style.PlateStyle.Brush,
            style.PlateStyle.Pen,
            style.PlateTextStyle.Brush,
            Heigth,
            style.FontsProvider.TextFont);
        // The bracket price line runs from 4 px right of its plate to offsetYX, which Draw passes
        // as the painted area's right edge.
        g.DrawLine(style.PriceLinePen,
            slTpInfoRectangle.Rectangle.Right + 4, slTpScreenCoord2,
            offsetYX, slTpScreenCoord2);

        // The stub that links this bracket to the vertical binding line sits 5 px to the left, or
        // 9 px to the right with right alignment, matching the X that Draw uses for the vertical
        // line.
        if (myRenderer.TradingToolsAlignment == TradingToolsAlignment.Left)
        {
            g.DrawLine(bindLinePen,
                slTpInfoRectangle.Rectangle.Left - 5, slTpScreenCoord2,
                slTpInfoRectangle.Rectangle.Left, slTpScreenCoord2);
        }
        else
        {
            g.DrawLine(bindLinePen,
                slTpInfoRectangle.Rectangle.Right + 9, slTpScreenCoord2,
                slTpInfoRectangle.Rectangle.Right, slTpScreenCoord2);
        }

        // Each bracket adds its own marker in the bracket style, placed at the converted price and
        // labelled with the real price.
        param.DrawPointers.Add(new DrawPricePointer(DrawPricePointerTypeEnum.VisualTrading,
            priceScaleMarkerPrice,
            style.PriceScaleMarkerBrush, style.PriceScaleMarkerFontBrush,
            tradingObject.Symbol.FormatPrice(slTpPrice)));
    }


    /// <summary>
    /// Runs the same filters as Draw, plus the modified flag and the visibility set by the last
    /// Draw. The hit test also sets the controller's hover state, so calling this changes what the
    /// plate shows as hovered.
    /// </summary>
    public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
    {
        if (myRenderer == null)
            return false;

        if (TradeWasModified)
            return false;

        if ((!myRenderer.ShowPositions) && GetType() == typeof(PositionTradingToolView))
            return false;

        if ((!myRenderer.ShowOrders) && GetType() == typeof(OrderTradingToolView))
            return false;

        if (!VisibleInCurrentView)
            return false;

        var ret = tradingObjectController.CheckIsMouseIn(new Point(x, y));

        tradingObjectController.IsHovered = ret;
        return ret;
    }

    /// <summary>
    /// Same filters as IsSelectCheck, but it uses the controller's move hit test, which may cover a
    /// different area than the click hit test. It also sets the hover state.
    /// </summary>
    public override bool IsSelectCheckForMove(int x, int y, Rectangle screenRect)
    {
        if (myRenderer == null)
            return false;

        if (TradeWasModified)
            return false;

        if ((!myRenderer.ShowPositions) && GetType() == typeof(PositionTradingToolView))
            return false;

        if ((!myRenderer.ShowOrders) && GetType() == typeof(OrderTradingToolView))
            return false;

        if (!VisibleInCurrentView)
            return false;

        var ret = tradingObjectController.CheckIsMouseInForMove(new Point(x, y));

        tradingObjectController.IsHovered = ret;
        return ret;
    }

    /// <summary>
    /// iconRect is grown by 4 px up and down only for this test and shrunk back before returning;
    /// without the second Inflate it would grow on every call. The order of the checks sets the
    /// priority: icon (only when collapsed), action, collapse, info, SL, TP, remove.
    /// </summary>
    protected override ToolSelectionType GetCurrentSelection(int x, int y)
    {
        ToolSelectionType ret = ToolSelectionType.None;
        iconRect.Inflate(0, 4);

        if (iconRect.Contains(x, y) && Collapsed)
            ret = ToolSelectionType.Icon;
        else if (actionButton.Contains(x, y))
            ret = ToolSelectionType.Action;
        else if (collapseButton.Contains(x, y))
            ret = ToolSelectionType.Collapse;
        else if (infoRect.Contains(x, y))
            ret = ToolSelectionType.Info;
        else if (slRect.Contains(x, y))
            ret = ToolSelectionType.SL;
        else if (tpRect.Contains(x, y))
            ret = ToolSelectionType.TP;
        else if (removeButton.Contains(x, y))
            ret = ToolSelectionType.Remove;

        iconRect.Inflate(0, -4);
        return ret;
    }

    /// <summary>
    /// A drag may start only when trading is not locked and one of these holds: the body is
    /// hovered, modifying is allowed and the OCO button is not capturing the mouse; or the SL or TP
    /// handle is captured and that bracket is allowed. The cursor must also have moved at least
    /// MinDistanceForStartMoving pixels from PrevY.
    /// </summary>
    public override bool CheckMinDistanceForStartMoving(int x, int y)
    {
        var MouseDownHover = ((OrderToolSelection)selection).MouseDownHover;
        return (!Utils.LockTrading && (tradingObjectController.IsHovered && AllowModify && !tradingObjectController.IsOCOCaptureMouse ||
                                            (tradingObjectController.IsSlCaptureMouse && AllowSL && !Utils.LockTrading ||
                                             tradingObjectController.IsTpCaptureMouse && AllowTP && !Utils.LockTrading)))
                && !(Math.Abs(movement.PrevY - y) < MinDistanceForStartMoving);
    }

    public override void ProcessMoveStart()
    {
        base.ProcessMoveStart();

        // When grouping shifted the plate, PrevY is moved by the shift so drag deltas start from
        // where the plate is drawn. For example, with original Y 200 and shifted Y 230, PrevY
        // drops by 30.
        if (((ITradingToolVisualGroupingSupport)this).ShiftedYCoord.HasValue)
        {
            movement.PrevY -= ((ITradingToolVisualGroupingSupport)this).ShiftedYCoord.Value - ((ITradingToolVisualGroupingSupport)this).OriginalYCoord;
        }

        // Linked bracket tools are looked up again at each drag start. A tool is cleared when the
        // order no longer has that bracket, so a stale tool is never moved.
        if (order != null)
        {
            if (order.TakeProfit != null)
            {
                takeProfitTool = (OrderTools.SlTpTradingTool)myRenderer.GetToolByTicketAndType(order.Id + "_TP", typeof(OrderTools.SlTpTradingTool));
            }
            else if (takeProfitTool != null)
            {
                takeProfitTool = null;
            }

            if (order.StopLoss != null)
            {
                stopLossTool = (OrderTools.SlTpTradingTool)myRenderer.GetToolByTicketAndType(order.Id + "_SL", typeof(OrderTools.SlTpTradingTool));
            }
            else if (stopLossTool != null)
            {
                stopLossTool = null;
            }
        }
    }

    /// <summary>
    /// Converts the cursor Y back to a price, undoing the Relative or Log conversion when the
    /// series uses one. The result goes to one of three cases: the SL handle (captured, or hovered
    /// while no SL exists), the TP handle in the same way, or the order body when modifying is
    /// allowed.
    /// </summary>
    public override void ProcessNewPosition(ChartWindow window, double x, double y, ChartCashItemSeries cashItemSeries = null)
    {
        var MouseDownHover = ((OrderToolSelection)selection).MouseDownHover;
        TradeWasModified = true;
        tradingObjectController.ErrorMode = false;

        var newValue = 0.0;

        var dataType = cashItemSeries?.settings.DataType ?? ChartCashItemSeriesDataType.Absolute;
        switch (dataType)
        {
            case ChartCashItemSeriesDataType.Absolute:
                newValue = window.PointsConverter.GetDataY(y);
                break;
            case ChartCashItemSeriesDataType.Relative:
                newValue = cashItemSeries.settings.relativeDataConverter.Revert(window.PointsConverter.GetDataY(y));
                break;
            case ChartCashItemSeriesDataType.Log:
                newValue = cashItemSeries.settings.logDataConverter.Revert(window.PointsConverter.GetDataY(y));
                break;
        }

        if (tradingObjectController.IsSlCaptureMouse || (!AlreadyHasSL && tradingObjectController.IsSlHovered))
        {
            tradingObjectController.CurrentSLPrice = newValue;

            var slPriceRounded = tradingObject.Symbol.RoundPriceToTickSize(tradingObjectController.CurrentSLPrice);

            // A Buy SL must end up below the compare price, and a Sell SL above it; otherwise
            // ErrorMode is set and the drag will be dropped. For example, with a Buy order at 100,
            // an SL rounded to 100 or higher is an error.
            tradingObjectController.ErrorMode = tradingObject.Side == Side.Buy ?
                slPriceRounded >= SlTpComparePrice :
                slPriceRounded <= SlTpComparePrice;
        }
        else if (tradingObjectController.IsTpCaptureMouse || (!AlreadyHasTP && tradingObjectController.IsTpHovered))
        {
            tradingObjectController.CurrentTPPrice = newValue;
            var tpPriceRounded = tradingObject.Symbol.RoundPriceToTickSize(tradingObjectController.CurrentTPPrice);

            // A Buy TP must end up above the compare price, and a Sell TP below it. A TP rounded
            // to exactly the compare price is an error for both sides.
            tradingObjectController.ErrorMode = tradingObject.Side == Side.Buy ?
                tpPriceRounded <= SlTpComparePrice :
                tpPriceRounded >= SlTpComparePrice;
        }
        else if (AllowModify)
        {
            // A body drag moves the base data point and records the raw cursor price for Draw to
            // preview.
            base.ProcessNewPosition(window, x, y, cashItemSeries);
            movingPrice = newValue;
            if (stopLossTool != null)
            {
                // The linked SL keeps its tick distance from the order. CountTicks measures the
                // distance from the old order price to the SL, and MovePrice applies it from the
                // rounded new price, with the sign set by which side of the order the SL lies on.
                double oldPrice = Price;
                decimal newSLOffset = global::너.TickOffsets.CountTicks(order.Symbol, oldPrice, (decimal)stopLossTool.Price - (decimal)oldPrice, false);
                double price = movingPrice;
                stopLossTool.MovingPrice = (double)global::너.TickOffsets.MovePrice(order.Symbol, order.Symbol.RoundPriceToTickSize(price), newSLOffset * Math.Sign(stopLossTool.Price - oldPrice), false);
                // The SL tool's preview Y is converted the same way as in drawing, so the
                // previewed bracket lines up with the series.
                switch (dataType)
                {
                    case ChartCashItemSeriesDataType.Absolute:
                        stopLossTool.movingScreenY = (int)Math.Round(window.PointsConverter.GetScreenY(stopLossTool.MovingPrice));
                        break;
                    case ChartCashItemSeriesDataType.Relative:
                        stopLossTool.movingScreenY = (int)Math.Round(window.PointsConverter.GetScreenY(cashItemSeries.settings.relativeDataConverter.Calculate(stopLossTool.MovingPrice)));
                        break;
                    case ChartCashItemSeriesDataType.Log:
                        stopLossTool.movingScreenY = (int)Math.Round(window.PointsConverter.GetScreenY(cashItemSeries.settings.logDataConverter.Calculate(stopLossTool.MovingPrice)));
                        break;
                }
                stopLossTool.TradeWasModified = true;
                // The raw cursor price and Y are passed to the SL tool as its parent's position;
                // ResetMouse later sets parentMovePrice back to -1.
                stopLossTool.parentMovePrice = newValue;
                stopLossTool.parentLineY = (int)y;
            }

            if (takeProfitTool != null)
            {
                // The TP is shifted by the same tick-distance method as the SL, so both brackets
                // keep their spacing from the order during the drag.
                double oldPrice = Price;
                decimal newTPOffset = global::너.TickOffsets.CountTicks(order.Symbol, oldPrice, (decimal)takeProfitTool.Price - (decimal)oldPrice, false);
                double price = movingPrice;
                takeProfitTool.MovingPrice = (double)global::너.TickOffsets.MovePrice(order.Symbol, order.Symbol.RoundPriceToTickSize(price), newTPOffset * Math.Sign(takeProfitTool.Price - oldPrice), false);
                switch (dataType)
                {
                    case ChartCashItemSeriesDataType.Absolute:
                        takeProfitTool.movingScreenY = (int)Math.Round(window.PointsConverter.GetScreenY(takeProfitTool.MovingPrice));
                        break;
                    case ChartCashItemSeriesDataType.Relative:
                        takeProfitTool.movingScreenY = (int)Math.Round(window.PointsConverter.GetScreenY(cashItemSeries.settings.relativeDataConverter.Calculate(takeProfitTool.MovingPrice)));
                        break;
                    case ChartCashItemSeriesDataType.Log:
                        takeProfitTool.movingScreenY = (int)Math.Round(window.PointsConverter.GetScreenY(cashItemSeries.settings.logDataConverter.Calculate(takeProfitTool.MovingPrice)));
                        break;
                }

                takeProfitTool.TradeWasModified = true;
                takeProfitTool.parentMovePrice = price;
                takeProfitTool.parentLineY = (int)y;
            }
        }

        // Runs the hit test again at the cursor, so the controller's hover and capture state
        // follows the drag.
        tradingObjectController.CheckIsMouseIn(new Point((int)x, (int)y));
    }

    public override void ProcessMoveFinish()
    {
        try
        {
            // The reset delegate is set before anything else, so it is in place whichever way this
            // method ends.
            reset = ResetModification;
            mouseDownSelection = ((OrderToolSelection)selection).MouseDownHover;
            // A drag that ended in error mode sends nothing: move state, change flags and linked
            // tools are reset, and Updated snaps the plate back to the order's price.
            if (tradingObjectController.ErrorMode)
            {
                base.ProcessMoveFinish();

                slPriceChanged = false;
                tpPriceChanged = false;
                TradeWasModified = false;
                ResetLinkedTools();

                ResetMouse();

                Updated();
                return;
            }

            cancel = CancelModification;
            var symbol = order?.Symbol;

            // The request starts from the order's current parameters with the chart's sending
            // source. Only the fields changed below differ from the order.
            orderParameters = new ModifyOrderRequestParameters(order)
            {
                SendingSource = myRenderer.Chart.SendingSource
            };

            // A request is built only when something was captured: the body, the SL handle or the
            // TP handle. Otherwise the move just finishes.
            if (tradingObjectController.IsMouseCaptured || tradingObjectController.IsSlCaptureMouse || tradingObjectController.IsTpCaptureMouse)
            {
                if (orderParameters.OrderType != null)
                {
                    if (tradingObjectController.IsSlCaptureMouse)
                    {
                        tradingObjectController.CurrentSLPrice = symbol.RoundPriceToTickSize(tradingObjectController.CurrentSLPrice);

                        // An absolute-measured SL is sent as a price. Otherwise it is sent as
                        // ticks from the open price; the argument order swaps with the side, so
                        // that in both cases the lower price comes first, since a valid Buy SL is
                        // below and a valid Sell SL is above.
                        if (orderParameters.OrderType.SLTPPriceMeasurement == PriceMeasurement.Absolute)
                        {
                            orderParameters.StopLoss = SlTpHolder.CreateSL(tradingObjectController.CurrentSLPrice, PriceMeasurement.Absolute);
                        }
                        else
                        {
                            var realOpenPrice = Price;
                            var ticks = order.Side == Side.Buy ? symbol.CalculateTicks(tradingObjectController.CurrentSLPrice, realOpenPrice) :
                                symbol.CalculateTicks(realOpenPrice, tradingObjectController.CurrentSLPrice);
                            orderParameters.StopLoss = SlTpHolder.CreateSL(ticks, PriceMeasurement.Offset);
                        }

                        slPriceChanged = true;
                    }
                    else if (tradingObjectController.IsTpCaptureMouse)
                    {
                        tradingObjectController.CurrentTPPrice = symbol.RoundPriceToTickSize(tradingObjectController.CurrentTPPrice);

                        // The TP uses the same absolute-or-ticks choice as the SL. Here a Buy
                        // passes the open price first and a Sell passes the TP first, which again
                        // puts the lower price first.
                        if (orderParameters.OrderType.SLTPPriceMeasurement == PriceMeasurement.Absolute)
                        {
                            orderParameters.TakeProfit = SlTpHolder.CreateTP(tradingObjectController.CurrentTPPrice, PriceMeasurement.Absolute);
                        }
                        else
                        {
                            var realOpenPrice = Price;
                            var ticks = order.Side == Side.Buy ? symbol.CalculateTicks(realOpenPrice, tradingObjectController.CurrentTPPrice) :
                                symbol.CalculateTicks(tradingObjectController.CurrentTPPrice, realOpenPrice);
                            orderParameters.TakeProfit = SlTpHolder.CreateTP(ticks, PriceMeasurement.Offset);
                        }

                        tpPriceChanged = true;
                    }
                    else
                    {
                        // The rounded target is kept in confirmingPrice, so the plate stays there
                        // while the confirmation is open.
                        var newPrice = symbol.RoundPriceToTickSize(movingPrice);
                        confirmingPrice = newPrice;
                        switch (order.OrderType.Behavior)
                        {
                            // For TrailingStop orders the trail offset becomes the absolute tick
                            // distance from the Ask for Buy, or to the Bid for Sell.
                            case OrderTypeBehavior.TrailingStop:
                                orderParameters.TriggerPrice = newPrice;
                                orderParameters.TrailOffset = Math.Abs(order.Side == Side.Buy ? symbol.CalculateTicks(symbol.Ask, newPrice) : symbol.CalculateTicks(newPrice, symbol.Bid));
                                break;
                            case OrderTypeBehavior.Stop:
                                orderParameters.TriggerPrice = newPrice;
                                break;
                            // StopLimit orders shift the trigger and the limit by the same
                            // difference, which keeps the gap between them. The cast through
                            // decimal trims binary rounding noise. For example, with trigger 100,
                            // limit 99.5 and target 101, they become 101 and 100.5.
                            case OrderTypeBehavior.StopLimit:
                                double difference = (double)(decimal)(newPrice - orderParameters.TriggerPrice);
                                orderParameters.TriggerPrice += difference;
                                orderParameters.Price += difference;
                                break;
                            default:
                                orderParameters.Price = newPrice;
                                break;
                        }

                        // Brackets measured in absolute prices are moved by the same number of
                        // ticks as the order, but only when the order has a single SL and a single
                        // TP. Multiple brackets are left unchanged here.
                        bool hasMultipleSLorTP = (order.StopLossItems.Length > 1 || order.TakeProfitItems.Length > 1);

                        if (order.TakeProfit != null && order.TakeProfit.PriceMeasurement == PriceMeasurement.Absolute && !hasMultipleSLorTP)
                        {
                            var ticks = symbol.CalculateTicks(Price, newPrice);
                            var newTPPrice = symbol.CalculatePrice(order.TakeProfit.Price, ticks);

                            orderParameters.TakeProfit = SlTpHolder.CreateTP(newTPPrice, PriceMeasurement.Absolute);
                            // This depends on ProcessMoveStart having found the linked tool.
                            // Adding the tool's Updated to the cancel delegate makes a declined
                            // confirmation restore the bracket.
                            takeProfitTool.parentCachedPrice = newPrice;

                            cancel += takeProfitTool.Updated;
                        }

                        if (order.StopLoss != null && order.StopLoss.PriceMeasurement == PriceMeasurement.Absolute && !hasMultipleSLorTP)
                        {
                            var ticks = symbol.CalculateTicks(Price, newPrice);
                            var newSLPrice = symbol.CalculatePrice(order.StopLoss.Price, ticks);

                            orderParameters.StopLoss = SlTpHolder.CreateSL(newSLPrice, PriceMeasurement.Absolute);
                            stopLossTool.parentCachedPrice = newPrice;

                            cancel += stopLossTool.Updated;
                        }
                    }

                    // The request is not sent here. OnConfirmationCallback receives the user's
                    // answer, with the cancel and reset delegates set above ready for it.
                    Application.Instance.Notifications.ShowConfirmation(GetConfirmationMessageText(), OnConfirmationCallback, g.qf.낤냎());
                }
                else
                {
                    base.ProcessMoveFinish();
                }
            }
            else
            {
                base.ProcessMoveFinish();
            }
        }
        catch
        {
            // Any exception drops the change: linked tools are reset and the move finishes without
            // a request.
            ResetLinkedTools();
            base.ProcessMoveFinish();
        }
        finally
        {
            // The controller's mouse capture is always released, on every path through this
            // method.
            tradingObjectController.ProcessMouseUp();
        }
    }

    /// <summary>
    /// The change flags are cleared first, so ResetMouse keeps the controller's SL and TP prices
    /// for brackets that exist. Updated then moves the plate back to the order's price.
    /// </summary>
    protected void CancelModification()
    {
        slPriceChanged = false;
        tpPriceChanged = false;
        ResetModification();
        Updated();
    }

    /// <summary>
    /// Clears the modified flag, finishes the base move, then resets linked tools and the stored
    /// mouse-down selection; it is also used as the reset delegate.
    /// </summary>
    protected void ResetModification()
    {
        TradeWasModified = false;
        base.ProcessMoveFinish();
        ResetLinkedTools();
        mouseDownSelection = ToolSelectionType.None;
    }

    /// <summary>
    /// Cancels the linked tools' previews and clears confirmingPrice, so Draw returns to the
    /// order's real price.
    /// </summary>
    protected void ResetLinkedTools()
    {
        stopLossTool?.CancelMoving();
        takeProfitTool?.CancelMoving();

        confirmingPrice = -1;
        ResetMouse();
    }

    /// <summary>
    /// A left click on the trigger zone of an expanded plate opens a small quantity editor near the
    /// plate. This happens only for a real order whose modification the rules allow.
    /// </summary>
    internal override void HandleMouseDown(ChartMouseNativeEventArgs args)
    {
        base.HandleMouseDown(args);

        tradingObjectController.CheckMouseDown(args);

        if (tradingObjectController.CheckMouseDownOnTriggerZone(args))
        {
            if (order != null && modifyAllowedByRules && args.Button == NativeMouseButtons.Left)
            {
                if (Collapsed) return;

                var screenX = args.X;
                // The editor is anchored at the click X and half a plate height below the price
                // point, then converted to screen coordinates when the chart exists.
                var positionY = screenPoints[0][1] + Heigth / 2;
                var parentPosition = new Point(screenX, positionY);
                if (myRenderer.Chart != null)
                    parentPosition = myRenderer.Chart.PointToScreen(parentPosition.X, parentPosition.Y);

                var showLot = Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType);
                // Quantities are shown in lots when the application setting says so (coef 1);
                // otherwise they are multiplied by LotSize. For example, with LotSize 100, a
                // MinLot of 0.01 shows as 1 unit.
                var coef = showLot ? 1 : order.Symbol.LotSize;

                var minQTY = order.Symbol.MinLot * coef;
                var maxQTY = order.Symbol.MaxLot * coef;
                // The step is LotStep in lots or NotionalValueStep in units, and the shown decimal
                // places are taken from the step's precision.
                var qtyStep = showLot ? order.Symbol.LotStep : order.Symbol.NotionalValueStep;

                var qtyDecimals = TradingPlatform.BusinessLayer.Utils.CoreMath.GetValuePrecision((decimal)qtyStep);

                var currentQTY = order.TotalQuantity * coef;
                string dimension = order.Symbol.Product?.Name;
                if (showLot)
                {
                    dimension = loc._(g.qf.냴냳(), null, g.qf.냴넋());
                }
                var orderQuantityItem = new SettingItemDouble("OrderChangeQuantity", currentQTY)
                {
                    Minimum = minQTY,
                    Maximum = maxQTY,
                    Increment = qtyStep,
                    DecimalPlaces = qtyDecimals,
                    UseTradingNumeric = true,
                    Dimension = dimension
                };

                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "TradingControl",
                    Parameters = new PluginParameters()
                        .Add("PluginSize", new Size(70, 30))
                        .Add("ScreenLocation", parentPosition)
                        .Add("SettingItem", orderQuantityItem)
                        .Add("ChangedCallback", new Action<object>(value =>
                        {
                            if (value is double newQuantity && order.TotalQuantity != newQuantity)
                            {
                                // The modify call runs on a background task, and dividing by coef
                                // turns units back into lots. For example, 250 units with LotSize
                                // 100 becomes 2.5.
                                var task = Task.Run(() =>
                                {
                                    return Core.Instance.ModifyOrder((Order)order, quantity: newQuantity / coef);
                                });
                            }
                        }))
                });
            }
        }
    }

    /// <summary>
    /// Acts only when the press and the release happen over the same element. Icon and Collapse
    /// toggle the plate, Action hands the order to the parameters provider, and Remove sends a
    /// cancel command. SL, TP and Line only show the lock message when trading is locked. The mouse
    /// state is reset in every case.
    /// </summary>
    public override void ProcessClick()
    {
        var MouseDownHover = ((OrderToolSelection)selection).MouseDownHover;
        if (MouseDownHover == ((OrderToolSelection)selection).CurrentHover)
        {
            switch (MouseDownHover)
            {
                case ToolSelectionType.Icon:
                case ToolSelectionType.Collapse:
                    Collapsed = !Collapsed;
                    break;
                case ToolSelectionType.Action:
                    if (Utils.LockTrading)
                    {
                        ShowLockTradingMessage();
                    }
                    else
                    {
                        orderParametersProvider.ChartVisualTrading(order, ChartTradingOperation.ActionButton, null);
                    }
                    break;
                case ToolSelectionType.Remove:
                    if (Utils.LockTrading)
                    {
                        ShowLockTradingMessage();
                    }
                    else
                    {
                        // The modified flag is held around the cancel command, so hit tests are
                        // ignored while it runs.
                        TradeWasModified = true;
                        myRenderer.Chart.CommandProcessor.ExecuteCommand(new CancelOrderChartCommand(myRenderer.Chart, order));
                        TradeWasModified = false;
                    }
                    break;
                case ToolSelectionType.SL:
                case ToolSelectionType.Line:
                    if (Utils.LockTrading)
                    {
                        ShowLockTradingMessage();
                    }
                    break;
                case ToolSelectionType.TP:
                    if (Utils.LockTrading)
                    {
                        ShowLockTradingMessage();
                    }
                    break;
            }
        }

        ResetMouse();
    }

    /// <summary>
    /// Clears the mouse-down selection and all move preview state.
    /// </summary>
    protected override void ResetMouse()
    {
        ((OrderToolSelection)selection).MouseDownHover = ToolSelectionType.None;
        // After a drag that ended in error, the SL and TP handles are collapsed and unhovered, so
        // the invalid handle disappears.
        if (tradingObjectController.ErrorMode)
        {
            tradingObjectController.IsSlCollapsed = true;
            tradingObjectController.IsSlHovered = false;
            tradingObjectController.IsTpCollapsed = true;
            tradingObjectController.IsTpHovered = false;
        }
        tradingObjectController.ErrorMode = false;
        movingPrice = movingYCoord = -1;

        // The current SL price is cleared only when there is no SL or it was just changed, so the
        // controller keeps the price of an existing, unchanged SL. The TP block below follows the
        // same rule.
        if (!AlreadyHasSL || slPriceChanged)
        {
            slPriceChanged = false;
            tradingObjectController.CurrentSLPrice = -1;
        }

        if (!AlreadyHasTP || tpPriceChanged)
        {
            tpPriceChanged = false;
            tradingObjectController.CurrentTPPrice = -1;
        }

        if (stopLossTool != null)
            stopLossTool.parentMovePrice = -1;

        if (takeProfitTool != null)
            takeProfitTool.parentMovePrice = -1;
    }

    /// <summary>
    /// After the base handling, the event is marked handled whenever the controller reports that it
    /// cannot control the plate.
    /// </summary>
    internal override void HandleMouseMove(ChartMouseNativeEventArgs args)
    {
        base.HandleMouseMove(args);

        args.Handled = !tradingObjectController.CanControl;
    }

    /// <summary>
    /// The split cursor is shown over the body when modifying is allowed. It is also shown over the
    /// SL or TP handles unless error mode is on; those handles also require AllowModify rather than
    /// AllowSL or AllowTP.
    /// </summary>
    internal override NativeCursors GetCursor(ChartMouseNativeEventArgs args)
    {
        if (tradingObjectController.IsBodyHovered && AllowModify)
        {
            return NativeCursors.HSplit;
        }

        if (tradingObjectController.IsSlCaptureMouse || tradingObjectController.IsSlHovered)
        {
            if (tradingObjectController.ErrorMode == false && AllowModify)
                return NativeCursors.HSplit;
        }

        if (tradingObjectController.IsTpCaptureMouse || tradingObjectController.IsTpHovered)
        {
            if (tradingObjectController.ErrorMode == false && AllowModify)
                return NativeCursors.HSplit;
        }

        return NativeCursors.None;
    }

    /// <summary>
    /// Hovering the info element gives a fixed tooltip from g.qf. Any other element falls through
    /// to the base tooltip.
    /// </summary>
    internal override string GetToolTipText(ChartMouseNativeEventArgs args)
    {
        string retString = string.Empty;
        if (((OrderToolSelection)selection).CurrentHover == ToolSelectionType.Info)
        {
            retString = g.qf.냴냉();
        }
        else
        {
            retString = null;
        }

        if (!string.IsNullOrEmpty(retString))
        {
            return retString;
        }

        return base.GetToolTipText(args);
    }

    public override void Dispose()
    {
        base.Dispose();
    }
    /// <summary>
    /// Forwards to a virtual hook that is empty here, so derived views can react to controller
    /// notifications.
    /// </summary>
    private void OnControllerNotification(object sender, EventArgs e)
    {
        ProcessControllerNotification();
    }

    protected virtual void ProcessControllerNotification()
    {

    }

    /// <summary>
    /// Subscribed to the controller's close request in the constructor. It shows the lock message
    /// instead of cancelling while trading is locked.
    /// </summary>
    protected void OnCloseRequested(object sender, EventArgs e)
    {
        if (Utils.LockTrading)
        {
            ShowLockTradingMessage();
        }
        else
        {
            CancelOrder();
        }
    }

    /// <summary>
    /// The modified flag is held around the cancel command, in the same way as the Remove action in
    /// ProcessClick.
    /// </summary>
    protected virtual void CancelOrder()
    {
        TradeWasModified = true;
        myRenderer.Chart.CommandProcessor.ExecuteCommand(new CancelOrderChartCommand(myRenderer.Chart, order));
        TradeWasModified = false;
    }

    /// <summary>
    /// The null-conditional is needed because the constructor calls this even when no controller
    /// was created.
    /// </summary>
    public override void OnThemeChanged()
    {
        base.OnThemeChanged();
        tradingObjectController?.OnThemeChanged();
    }

    public override void Localize()
    {
        base.Localize();
        tradingObjectController?.Localize();
    }

    /// <summary>
    /// Turns the controller's OCO button on only when at least one order can be linked with this
    /// one.
    /// </summary>
    public void UpdateOcoAvailability()
    {
        if (tradingObjectController is OrderTradingObjectControl controller)
        {
            controller.AllowOCO = GetOcoCandidates(order).Count > 0;
        }
    }
    /// <summary>
    /// Builds one menu item per link candidate. Each label shows side, quantity, type name, price
    /// (the trigger price when Price is NaN) and id.
    /// </summary>
    private void OnOcoContextMenu(object sender, EventArgs e)
    {
        List<NativeMenuItem> menuItems = new();

        foreach (var candidate in GetOcoCandidates(order))
        {
            var menuItem = new NativeMenuItem
            {
                Text = $"{g.qf.냴냰()}{candidate.Side}{g.qf.냝()}{candidate.Symbol.FormatQuantity(candidate.TotalQuantity, Application.Instance.NeedDisplayQuantityInLots(candidate.Symbol.SymbolType))}{g.qf.냝()}" +
                       $"{candidate.OrderType.Name}{g.qf.냝()}{candidate.Symbol.FormatPrice(double.IsNaN(candidate.Price) ? candidate.TriggerPrice : candidate.Price)}{g.qf.냴넆()}{candidate.Id}{g.qf.냬()}",
                Action = (item) =>
                {
                    // Both orders are sent in one link request over the first order's connection,
                    // on a background task.
                    var ordersToLink = new List<IOrder> { order, candidate };
                    Task.Run(() => Core.Instance.SendCustomRequest(ordersToLink.First().ConnectionId,
                        new LinkOCORequestParameters { OrdersToLink = ordersToLink }));
                },
                Tag = candidate
            };

            // While a menu item has focus, the candidate's plate is highlighted on the chart. On
            // losing focus the highlight is cleared only if it still belongs to that candidate,
            // and the chart is redrawn.
            menuItem.FocusedChanged += () =>
            {
                var visualTradingTool = myRenderer.GetToolByTicketAndType(candidate.Id, typeof(OrderTradingToolView));
                if (visualTradingTool != null)
                {
                    if (menuItem.Focused)
                    {
                        myRenderer.HightlightedTool = visualTradingTool;
                    }
                    else if (myRenderer.HightlightedTool == visualTradingTool)
                    {
                        myRenderer.HightlightedTool = null;
                    }
                    myRenderer.Chart.RedrawBuffer();
                }
            };

            menuItems.Add(menuItem);
        }

        if (menuItems != null)
        {
            var parameters = new PluginParameters("SettingItem", new NativeContextMenu() { Items = menuItems });

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "TradingControl",
                Parameters = parameters
            });
        }
    }

    /// <summary>
    /// An order can be linked only when it exists, is not attached to a position, is not already in
    /// a group, and the rules manager allows the operation for its account, symbol and type.
    /// </summary>
    private static bool CanLinkToOco(IOrder source)
    {
        if (source == null)
        {
            return false;
        }

        if (!string.IsNullOrEmpty(source.PositionId))
        {
            return false;
        }

        if (!string.IsNullOrEmpty(source.GroupId))
        {
            return false;
        }

        if (Core.Instance.RulesManager.IsAllowed(g.qf.냴냨(), source.Account, source.Symbol, source.OrderType).Status != TradingOperationStatus.OK)
        {
            return false;
        }

        return true;
    }

    /// <summary>
    /// Candidates are other orders, compared by reference, on the same connection, symbol and
    /// account that can also be linked. They are sorted by trigger price when it is set and by
    /// Price otherwise, highest first, and an order that cannot be linked gets an empty list.
    /// </summary>
    private static List<Order> GetOcoCandidates(IOrder source)
    {
        if (!CanLinkToOco(source))
        {
            return new List<Order>();
        }

        return Core.Instance.Orders
            .Where(candidate => candidate != source && candidate.ConnectionId == source.ConnectionId && candidate.Symbol == source.Symbol && candidate.Account == source.Account && CanLinkToOco(candidate))
            .OrderByDescending(candidate =>
            {
                if (!double.IsNaN(candidate.TriggerPrice))
                {
                    return candidate.TriggerPrice;
                }

                return candidate.Price;
            })
            .ToList();
    }

    /// <summary>
    /// Entering a group hides the controller's price line and marks the view as grouped.
    /// </summary>
    void ITradingToolVisualGroupingSupport.InitiateGroupState()
    {
        tradingObjectController.DrawPriceLine = false;
        InGroup = true;
    }

    /// <summary>
    /// Leaving a group clears the Y shift and restores the price marker and the price line.
    /// </summary>
    void ITradingToolVisualGroupingSupport.ResetGroupState(TradingToolsAlignment alignment)
    {
        ((ITradingToolVisualGroupingSupport)this).ShiftedYCoord = null;
        DrawPointer = true;
        tradingObjectController.DrawPriceLine = true;
        InGroup = false;
    }

    public bool DrawPointer
    {
        get => drawPointer;
        set => drawPointer = value;
    }
    int? ITradingToolVisualGroupingSupport.ShiftedYCoord
    {
        get => shiftedYCoord;
        set => shiftedYCoord = value;
    }

    bool collapsedByGroup;
    public bool CollapsedByGroup
    {
        get => collapsedByGroup;
        set => collapsedByGroup = value;
    }

    bool inGroup;
    public bool InGroup
    {
        get => inGroup;
        set => inGroup = value;
    }

    /// <summary>
    /// The price stored by Updated, which is the order's effective Price at the last update.
    /// </summary>
    double ITradingToolVisualGroupingSupport.OriginalPrice => dataCacheTool.Points[0][1];

    /// <summary>
    /// Y of the price point before any grouping shift; ProcessMoveStart subtracts it from the
    /// shifted Y.
    /// </summary>
    int ITradingToolVisualGroupingSupport.OriginalYCoord => screenPoints[0][1];

    Pen ITradingToolVisualGroupingSupport.PriceLinePen => tradingObjectController?.GetPriceLinePen();

    /// <summary>
    /// Right edge of the controller plate.
    /// </summary>
    int ITradingToolVisualGroupingSupport.MaxX => tradingObjectController.Rectangle.Right;
}
