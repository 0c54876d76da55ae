/*
 * Draws and handles one chart marker for a stop-loss or take-profit level. The level belongs
 * either to a parent order's attached bracket (ParentOrder) or to a separate close order
 * (TradingOrder), and TradingOrder wins in ID, Price and Side when it is set. Updated caches the
 * level's time and price, UpdateScreenPoints projects it and the parent's line, and Draw places an
 * SlTpTradingToolControl, a price-scale pointer and bind lines to the parent marker. A drag runs
 * CheckMinDistanceForStartMoving, then repeated ProcessNewPosition calls, then ProcessMoveFinish,
 * which builds a ModifyOrderRequestParameters and asks for confirmation. The control's close and
 * trailing events cancel the level or toggle trailing, and -1 marks "no value" in the moving,
 * pending and cached price fields.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingTools;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls;

namespace OrderTools
{
    internal partial class SlTpTradingTool : TradingToolViewBase, IDisposable, ITradingToolVisualGroupingSupport
    {
        /// <summary>
        /// Filled by Updated from TradingOrder.PositionId; it stays null for bracket markers, whose
        /// price falls back to ParentOrder instead.
        /// </summary>
        public Position ParentPosition;
        /// <summary>
        /// Order whose attached StopLoss or TakeProfit holder this marker shows when TradingOrder
        /// is null.
        /// </summary>
        public IOrder ParentOrder;
        /// <summary>
        /// Separate order that is itself the SL or TP; its TriggerPrice (SL) or Price (TP) becomes
        /// the marker price.
        /// </summary>
        public IOrder TradingOrder;
        /// <summary>
        /// Receives ChartVisualTrading notifications from the action button and from the close
        /// handler.
        /// </summary>
        internal IGetOrderParameters getOrderParameters;
        /// <summary>
        /// Fixed at construction; chooses SL or TP behaviour for the whole life of the tool.
        /// </summary>
        private bool isStopLoss;
        private SlTpTradingToolControl controlButton;
        private readonly SlTpTradingToolStyle style;

        /// <summary>
        /// For a separate order this asks TradingOperations whether CancelOrder is allowed, and for
        /// a bracket it asks the rules manager with the parent's account, symbol and order type;
        /// with neither order, or a null result, it yields false.
        /// </summary>
        protected virtual bool AllowCancelOrder
        {
            get
            {
                AllowedResult allowedResult = null;
                if (TradingOrder != null)
                    allowedResult = TradingOperations.IsAllowed(TradingOperation.CancelOrder, new TradingOperationParameters()
                    {
                        Order = TradingOrder
                    });
                else if (ParentOrder != null)
                {
                    allowedResult = Core.Instance.RulesManager.IsAllowed(MembersResolver.TradingRuleName, ParentOrder.Account, ParentOrder.Symbol, ParentOrder.OrderType);
                }
                return allowedResult != null && allowedResult.Status == TradingOperationStatus.Allowed;
            }
        }

        /// <summary>
        /// False whenever the renderer hides orders, even for a position-bound marker; otherwise it
        /// uses the platform's SL-trailing check for the parent order and position.
        /// </summary>
        protected virtual bool AllowTS
        {
            get
            {
                if (!myRenderer.ShowOrders)
                    return false;
                return TradingOperations.IsOrderSLTrailAllowed(new TradingOperationParameters()
                {
                    Order = this.ParentOrder,
                    Position = this.ParentPosition
                }).Status == TradingOperationStatus.Allowed;
            }
        }

        /// <summary>
        /// A collapsed marker cannot be dragged. The rule check uses TradingOrder when set, else
        /// ParentOrder, and a missing result counts as not allowed.
        /// </summary>
        protected virtual bool AllowModify
        {
            get
            {
                if (Collapsed)
                    return false;
                AllowedResult allowedResult = null;
                IOrder order = TradingOrder ?? ParentOrder;
                if (order != null)
                    allowedResult = Core.Instance.RulesManager.IsAllowed(MembersResolver.TradingRuleName, order.Account, order.Symbol, order.OrderType);
                if (allowedResult == null)
                    return false;
                return allowedResult.Status == TradingOperationStatus.Allowed;
            }
        }

        /// <summary>
        /// Bracket markers have no order of their own, so the ID joins the parent ID, a separator
        /// and an SL or TP tag; the two markers of one parent therefore get distinct IDs.
        /// </summary>
        public override string ID => TradingOrder != null
                ? TradingOrder.Id
                : $"{ParentOrder.Id}{MembersResolver.IdSeparator}{(isSl ? MembersResolver.i_stoploss : MembersResolver.i_takeprofit)}";

        /// <summary>
        /// Collapse state lives in the control, so the button and this tool can never disagree.
        /// </summary>
        public override bool Collapsed
        {
            get => controlButton.IsCollapsed;
            set => controlButton.IsCollapsed = value;
        }

        public override bool Hovered => controlButton.IsHovered;

        public override bool HighlightRequired
        {
            get { return base.HighlightRequired; }
            // Highlight is mirrored into the control so the drawn button follows the base
            // highlight state.
            set
            {
                base.HighlightRequired = value;
                controlButton.HighlightRequired = value;
            }
        }

        /// <summary>
        /// Screen Y of the parent order or position line that the bind line runs to; -1 until
        /// UpdateScreenPoints computes it.
        /// </summary>
        internal int parentLineY = -1;
        /// <summary>
        /// When either this or parentCachedPrice is set, UpdateScreenPoints stops recomputing
        /// parentLineY and DescriptionText uses it as the open price, with parentMovePrice taking
        /// priority.
        /// </summary>
        internal double parentMovePrice = -1.0d;
        /// <summary>
        /// pendingPrice holds the dropped price from mouse release until the confirmation is
        /// answered or the modification is reset.
        /// </summary>
        internal double parentCachedPrice = -1.0d, pendingPrice = -1d;
        /// <summary>
        /// Price under the cursor during a drag, already reverted from relative or log scale; -1
        /// when not dragging.
        /// </summary>
        public double MovingPrice = -1.0d;
        internal double movingScreenY = -1.0d;
        /// <summary>
        /// Set while a drag or a close command is in progress; while true the marker cannot be
        /// selected and its price pointer is drawn gray.
        /// </summary>
        public bool TradeWasModified { get; set; }
        /// <summary>
        /// For a separate order, SL reads TriggerPrice and TP reads Price. For a bracket, absolute
        /// holders return their price directly, and offset holders move from the entry price: an SL
        /// goes against the parent side and a TP goes with it. For example, a buy parent with a
        /// 10-tick SL offset gives CalculatePrice(open, -10). If the matching holder is missing,
        /// the result is NaN.
        /// </summary>
        public override double Price
        {
            get
            {
                if (TradingOrder != null)
                    return isSl ? TradingOrder.TriggerPrice : TradingOrder.Price;
                if (ParentOrder != null)
                {
                    var openPrice = ParentOrderPrice;
                    if (double.IsNaN(openPrice))
                    {
                        openPrice = ParentOrder.Symbol.Last;
                        if (double.IsNaN(openPrice))
                            openPrice = ParentOrder.Side == Side.Buy
                                    ? ParentOrder.Symbol.Bid
                                    : ParentOrder.Symbol.Ask;
                    }

                    if (isSl && ParentOrder.StopLoss != null)
                    {
                        if (ParentOrder.StopLoss.PriceMeasurement == PriceMeasurement.Absolute)
                            return ParentOrder.StopLoss.Price;

                        var sign = ParentOrder.Side == Side.Buy ? -1 : 1;
                        return ParentOrder.Symbol.CalculatePrice(openPrice, sign * ParentOrder.StopLoss.Price);
                    }

                    if (!isSl && ParentOrder.TakeProfit != null)
                    {
                        if (ParentOrder.TakeProfit.PriceMeasurement == PriceMeasurement.Absolute)
                            return ParentOrder.TakeProfit.Price;

                        var sign = ParentOrder.Side == Side.Buy ? 1 : -1;
                        return ParentOrder.Symbol.CalculatePrice(openPrice, sign * ParentOrder.TakeProfit.Price);
                    }
                }
                return double.NaN;
            }
        }

        /// <summary>
        /// Stop and stop-limit parents enter at their trigger price and other parents at their
        /// limit price. A NaN value, as for an order without a price, falls back to Last, then Bid
        /// for buy or Ask for sell. Without a parent order this reads ParentPosition.OpenPrice, so
        /// ParentPosition must be set.
        /// </summary>
        private double ParentOrderPrice
        {
            get
            {
                if (ParentOrder != null)
                {
                    var price = ParentOrder.OrderType.Behavior == OrderTypeBehavior.Stop || ParentOrder.OrderType.Behavior == OrderTypeBehavior.StopLimit ? ParentOrder.TriggerPrice : ParentOrder.Price;
                    if (double.IsNaN(price))
                    {
                        price = ParentOrder.Symbol.Last;
                        if (double.IsNaN(price))
                            price = ParentOrder.Side == Side.Buy
                                    ? ParentOrder.Symbol.Bid
                                    : ParentOrder.Symbol.Ask;
                    }
                    return price;
                }
                else
                    return ParentPosition.OpenPrice;
            }
        }

        /// <summary>
        /// A bracket closes the parent, so its side is the opposite of the parent's: a Buy parent
        /// gives Sell.
        /// </summary>
        internal Side Side => TradingOrder != null ? TradingOrder.Side : ParentOrder.Side != Side.Buy ? Side.Buy : Side.Sell;

        internal double TotalQuantity => TradingOrder != null ? TradingOrder.TotalQuantity : ParentOrder.TotalQuantity;

        internal bool isSl => isStopLoss;
        /// <summary>
        /// A separate order counts as trailing when its type behaves as StopLimit, the same mapping
        /// OnModifySltp uses. A bracket is trailing only for the SL marker with IsTrailing set, so
        /// a bracket TP is never trailing.
        /// </summary>
        private bool isTrailingStop => TradingOrder != null
                    ? TradingOrder.OrderType.Behavior == OrderTypeBehavior.StopLimit
                    : isSl && ParentOrder.StopLoss.IsTrailing;

        /// <summary>
        /// Order-bound markers follow the renderer's ShowOrders flag and position-bound markers
        /// follow ShowPositions; a hidden style hides both.
        /// </summary>
        public override bool Visible
        {
            get
            {
                if (!style.Visible)
                    return false;
                return myRenderer != null && (ParentOrder != null && myRenderer.ShowOrders || ParentPosition != null && myRenderer.ShowPositions);
            }
        }

        /// <summary>
        /// Control height, used to centre the icon vertically on the level's Y.
        /// </summary>
        public int Heigth => controlButton.Height;

        /// <summary>
        /// Looks up the parent marker first so a new SL or TP marker starts with the parent's
        /// collapsed state.
        /// </summary>
        public SlTpTradingTool(IOrder parentOrder, IOrder positionOrder, IGetOrderParameters getParent, ChartTradingToolsRenderer myRenderer, bool isStopLoss, SlTpTradingToolStyle style)
        {
            ParentOrder = parentOrder;
            TradingOrder = positionOrder;
            getOrderParameters = getParent;
            this.myRenderer = myRenderer;
            this.style = style;
            this.isStopLoss = isStopLoss;

            TradingToolViewBase parentTool = null;
            if (ParentOrder != null)
                parentTool = myRenderer.GetToolByTicketAndType(parentOrder.Id, typeof(OrderTradingToolView));
            else if (TradingOrder != null && !string.IsNullOrEmpty(TradingOrder.PositionId))
                parentTool = myRenderer.GetToolByTicketAndType(TradingOrder.PositionId, typeof(PositionTradingToolView));

            controlButton = new SlTpTradingToolControl(this.isStopLoss, myRenderer, ParentOrder, TradingOrder, style);
            // Both control events route back into this tool: close cancels the level and the
            // trailing toggle starts a modification.
            controlButton.OnClose += OnCloseSltp;
            controlButton.OnTrailingStopChanged += OnModifySltp;
            if (parentTool != null)
                controlButton.IsCollapsed = parentTool.Collapsed;
            // OnlyY limits a drag to vertical movement, since only the price of the level can
            // change.
            movingType = MovingType.OnlyY;

            // Seeds the cached point so the first UpdateScreenPoints has a time and price to
            // project.
            Updated();
        }

        /// <summary>
        /// Returns early when there is no separate order and the parent has neither SL nor TP, so
        /// no cached point is written.
        /// </summary>
        public override void Updated()
        {
            if (TradingOrder == null && (ParentOrder == null || (ParentOrder.StopLoss == null && ParentOrder.TakeProfit == null)))
                return;

            if (TradingOrder != null && !string.IsNullOrEmpty(TradingOrder.PositionId))
                ParentPosition = Core.Instance.GetPositionById(TradingOrder.PositionId, TradingOrder.ConnectionId);

            // Point 0 stores the last update time in ticks as X and the level price as Y; the base
            // projection turns it into screenPoints.
            dataCacheTool.Points[0][0] = (TradingOrder ?? ParentOrder).LastUpdateTime.Ticks;
            dataCacheTool.Points[0][1] = Price;

            // A pending dropped price keeps the marker at the drop point while the confirmation is
            // open. Without that check, every order update would cancel the move and snap it back.
            if (!drawState.BeforeAccountData && pendingPrice == -1d)
                CancelMoving();
        }

        /// <summary>
        /// Unlike ResetModification, this also finishes the base move and resets the mouse, but it
        /// leaves parentCachedPrice untouched.
        /// </summary>
        public override void CancelMoving()
        {
            base.ProcessMoveFinish();

            TradeWasModified = false;
            pendingPrice = -1d;

            ResetMouse();
        }

        /// <summary>
        /// Places the control, adds a price-scale pointer and draws bind lines to the parent, and
        /// tells the parent marker whether to draw its SL or TP line. Any exception is caught and
        /// ignored, so a failing marker does not stop the rest of the frame.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow window, ChartRendererDrawingAdvancedParams param)
        {
            if (!style.Visible || myRenderer == null)
                return;
            try
            {
                var sklad = (int)gr.ClipBounds.X;
                var dist = (int)gr.ClipBounds.Right;
                var distance = screenPoints[0][0];
                if (distance < sklad + 9)
                    distance = sklad + 9;

                // Horizontal offset as a share of the window width, from the position style for a
                // position-bound order and the order style otherwise. For example, 5 percent of an
                // 800-pixel window gives 40.
                var modifcuator = (int)((TradingOrder != null && !string.IsNullOrEmpty(TradingOrder.PositionId) ? myRenderer.positionTradeStyle.OffsetPercentage : myRenderer.orderTradeStyle.OffsetPercentage) / 100d * window.ClientRectangle.Width);
                // Left alignment starts 15 pixels inside the clip. Right alignment backs off the
                // control width (10 before it is measured) plus 10 pixels from the clip's right
                // edge.
                if (myRenderer == null || myRenderer.TradingToolsAlignment == TradingToolsAlignment.Left)
                    distance = 15 + sklad + modifcuator;
                else
                    distance = dist - (controlButton.Rectangle.Width > 0 ? controlButton.Rectangle.Width : 10) - 10 - modifcuator;

                int singleOrderX = distance; //화면 X 좌표
                int singleOrderY = screenPoints[0][1] - 2 + 1; //화면 Y 좌표
                // Y priority is the drag or pending Y first, then the Y shifted by visual
                // grouping, then the projected price point.
                if (MovingPrice != -1d || pendingPrice != -1d)
                    singleOrderY = (int)movingScreenY;
                else if (((ITradingToolVisualGroupingSupport)this).ShiftedYCoord.HasValue && MovingPrice == -1d)
                    singleOrderY = ((ITradingToolVisualGroupingSupport)this).ShiftedYCoord.Value - 1;
                // Any selection state other than the default counts as highlighted and keeps the
                // price pointer shown on a collapsed marker.
                bool highlight = toolSelection.CurrentState != default;

                // The icon sits 8 pixels left of the anchor and is centred vertically on it.
                iconRect.X = singleOrderX - 8;
                iconRect.Y = singleOrderY - Heigth / 2;
                // Nothing is drawn when the anchor falls outside the clip; the else branch then
                // clears the parent's SL or TP line flag.
                if (gr.ClipBounds.Contains(singleOrderX, singleOrderY))
                {
                    // The control is drawn only in a trading context, with anti-aliasing switched
                    // off and the previous smoothing mode restored afterwards.
                    if (!param.EvnorixChart.EvnorixChartTradingToolsRenderer.NotTradingContext)
                    {
                        var prevMode = gr.SmoothingMode;
                        gr.SmoothingMode = SmoothingMode.None;

                        // The info text is refreshed every frame so it follows MovingPrice,
                        // pendingPrice and ErrorMode.
                        List<string> controlButtonText = DescriptionText();
                        controlButton.Location = iconRect.Location;
                        controlButton.SetInfoText(controlButtonText);
                        controlButton.IsTrailingStop = isTrailingStop;
                        controlButton.AllowTrailingStop = AllowTS;
                        controlButton.Draw(gr, window);
                        gr.SmoothingMode = prevMode;
                    }

                    if (style.ShowPriceScaleMarker && DrawPointer)
                    {
                        // A collapsed marker still shows its pointer when it is highlighted or
                        // hovered.
                        if (!Collapsed || highlight || controlButton.IsHovered)
                        {
                            var brushHighlighted = style.PriceScaleMarkerBrush;
                            if (TradeWasModified)
                                brushHighlighted = grayBrush;

                            double price = Price;

                            // A pending dropped price outranks the live drag price, and both are
                            // rounded to tick size so the label matches what would be sent.
                            if (pendingPrice != -1)
                                price = (ParentOrder ?? TradingOrder).Symbol.RoundPriceToTickSize(pendingPrice);
                            else if (MovingPrice != -1)
                                price = (ParentOrder ?? TradingOrder).Symbol.RoundPriceToTickSize(MovingPrice);
                            else
                                price = Price;

                            // The label text is formatted from the real price before the
                            // conversion below, so the text shows the price while the pointer's
                            // position follows the series scale.
                            var priceString = (ParentOrder ?? TradingOrder).Symbol.FormatPrice(price);

                            // With no series settings the chart is treated as absolute, and the
                            // price is used as it is.
                            switch (param.EvnorixChart.cashItemSeriesSettings?.DataType ?? ChartCashItemSeriesDataType.Absolute)
                            {
                                case ChartCashItemSeriesDataType.Absolute:
                                    break;
                                case ChartCashItemSeriesDataType.Relative:
                                    price = param.EvnorixChart.cashItemSeriesSettings.relativeDataConverter.Calculate(price);
                                    break;
                                case ChartCashItemSeriesDataType.Log:
                                    price = param.EvnorixChart.cashItemSeriesSettings.logDataConverter.Calculate(price);
                                    break;
                            }
                            // Pointers are collected in param.DrawPointers rather than drawn here.
                            param.DrawPointers.Add(new DrawPricePointer(DrawPricePointerTypeEnum.VisualTrading, price, brushHighlighted, style.PriceScaleMarkerFontBrush, priceString));
                        }
                    }

                    // When the parent's visual group is collapsed, the bind lines are skipped
                    // because the parent line they would join is not shown.
                    bool isParentGroupCollapsed = false;
                    if (ParentOrder != null)
                    {
                        var parentTool = myRenderer?.GetToolByTicketAndType(ParentOrder.Id, typeof(OrderTradingToolView));
                        if (parentTool != null)
                        {
                            if (isSl)
                                parentTool.DrawSlLine = true;
                            else
                                parentTool.DrawTpLine = true;
                            // A grouped parent that is not collapsed may be drawn at a shifted Y;
                            // the bind line then targets that Y plus 2 instead of the projected
                            // price.
                            if (parentTool is ITradingToolVisualGroupingSupport groupableParentTool && groupableParentTool.InGroup)
                            {
                                if (groupableParentTool.CollapsedByGroup)
                                    isParentGroupCollapsed = true;
                                else if (groupableParentTool.ShiftedYCoord is not null)
                                    parentLineY = groupableParentTool.ShiftedYCoord.Value + 2;
                            }
                        }
                    }
                    else if (TradingOrder != null && !string.IsNullOrEmpty(TradingOrder.PositionId))
                    {
                        var parentTool = myRenderer.GetToolByTicketAndType(TradingOrder.PositionId, typeof(PositionTradingToolView));
                        if (parentTool != null)
                        {
                            if (isSl)
                                parentTool.DrawSlLine = true;
                            else
                                parentTool.DrawTpLine = true;
                            if (parentTool is ITradingToolVisualGroupingSupport groupableParentTool && groupableParentTool.InGroup)
                            {
                                if (groupableParentTool.CollapsedByGroup)
                                    isParentGroupCollapsed = true;
                                else if (groupableParentTool.ShiftedYCoord is not null)
                                    parentLineY = groupableParentTool.ShiftedYCoord.Value + 2;
                            }
                        }
                    }

                    // Left alignment draws a 5-pixel stub left of the icon, then a vertical line
                    // to the parent; the end is 3 pixels short when the parent is below and 2 when
                    // it is above. Right alignment draws a stub from dist-16-modifcuator to
                    // dist-9-modifcuator at Y+1, then a vertical line to parentLineY-1.
                    if (DrawBindLines && !isParentGroupCollapsed)
                    {
                        if (myRenderer == null || myRenderer.TradingToolsAlignment == TradingToolsAlignment.Left)
                        {
                            gr.DrawLine(bindLinePen, iconRect.Left - 5, singleOrderY, iconRect.Left, singleOrderY);
                            if (parentLineY > singleOrderY)
                                gr.DrawLine(bindLinePen, iconRect.Left - 5, singleOrderY, iconRect.Left - 5, parentLineY - 3);
                            else
                                gr.DrawLine(bindLinePen, iconRect.Left - 5, singleOrderY, iconRect.Left - 5, parentLineY - 2);
                        }
                        else
                        {
                            gr.DrawLine(bindLinePen, dist - 11 - 5 - modifcuator, singleOrderY + 1, dist - 4 - 5 - modifcuator, singleOrderY + 1);
                            gr.DrawLine(bindLinePen, dist - 4 - 5 - modifcuator, singleOrderY + 1, dist - 4 - 5 - modifcuator, parentLineY - 1);

                        }
                    }
                }
                else
                {
                    // Off-screen, the parent marker is told not to draw the SL or TP line, so no
                    // line points at a marker that is not visible.
                    if (ParentOrder != null)
                    {
                        var parentTool = myRenderer.GetToolByTicketAndType(ParentOrder.Id, typeof(OrderTradingToolView));
                        if (isSl)
                            parentTool.DrawSlLine = false;
                        else
                            parentTool.DrawTpLine = false;
                    }
                    else if (TradingOrder != null && !string.IsNullOrEmpty(TradingOrder.PositionId))
                    {
                        var parentTool = myRenderer.GetToolByTicketAndType(TradingOrder.PositionId, typeof(PositionTradingToolView));
                        if (isSl)
                            parentTool.DrawSlLine = false;
                        else
                            parentTool.DrawTpLine = false;
                    }
                }

            }
            catch
            {
            }
        }

        /// <summary>
        /// After the base projection, this recomputes parentLineY from the parent's entry price,
        /// converted to relative or log scale when the series uses one.
        /// </summary>
        public override void UpdateScreenPoints(ChartWindow window, ChartCashItemSeries cashItemSeries = null)
        {
            base.UpdateScreenPoints(window, cashItemSeries);

            // A set parentMovePrice or parentCachedPrice freezes parentLineY at its current value.
            if (parentMovePrice == -1.0d && parentCachedPrice == -1.0d)
            {
                var value = ParentOrderPrice;
                switch (cashItemSeries?.settings?.DataType ?? ChartCashItemSeriesDataType.Absolute)
                {
                    // An unknown data type returns early and leaves parentLineY as it was.
                    default:
                        return;
                    case ChartCashItemSeriesDataType.Absolute:
                        parentLineY = (int)Math.Round(window.PointsConverter.GetScreenY(value));
                        break;
                    case ChartCashItemSeriesDataType.Relative:
                        parentLineY = (int)Math.Round(window.PointsConverter.GetScreenY(cashItemSeries.settings.relativeDataConverter.Calculate(value)));
                        break;
                    case ChartCashItemSeriesDataType.Log:
                        parentLineY = (int)Math.Round(window.PointsConverter.GetScreenY(cashItemSeries.settings.logDataConverter.Calculate(value)));
                        break;
                }
            }
        }

        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            // Nothing is selectable while a modification or close is in progress.
            if (TradeWasModified)
                return false;
            GetCurrentSelection(x, y);
            // Hit testing updates the control's hover state as a side effect;
            // CheckMinDistanceForStartMoving and the tooltip rely on it.
            var controlButtonHovered = controlButton.CheckIsMouseIn(new Point(x, y));
            controlButton.IsHovered = controlButtonHovered;
            return controlButtonHovered;
        }

        /// <summary>
        /// Regions are tested in a fixed order and the first match wins; the icon counts only when
        /// the marker is collapsed.
        /// </summary>
        protected override ToolSelectionType GetCurrentSelection(int x, int y)
        {
            var result = ToolSelectionType.None;
            if (iconRect.Contains(x, y) && Collapsed)
                result = ToolSelectionType.Icon;
            else if (actionButton.Contains(x, y))
                result = ToolSelectionType.Action;
            else if (collapseButton.Contains(x, y))
                result = ToolSelectionType.Collapse;
            else if (infoRect.Contains(x, y))
                result = ToolSelectionType.Info;
            else if (trailingButton.Contains(x, y))
                result = ToolSelectionType.Trailing;
            else if (removeButton.Contains(x, y))
                result = ToolSelectionType.Remove;

            return result;
        }

        /// <summary>
        /// Requires trading to be unlocked, modification to be allowed and the control to be
        /// hovered. The pointer must also have moved at least MinDistanceForStartMoving from
        /// drawState.OrderY; with a minimum of 5 and OrderY 100, y=103 does not start a drag but
        /// y=105 does.
        /// </summary>
        public override bool CheckMinDistanceForStartMoving(int x, int y)
        {
            if (Utils.LockTrading)
                return false;
            return AllowModify && controlButton.IsHovered && !Utils.LockTrading &&
                    !(Math.Abs(drawState.OrderY - y) < MinDistanceForStartMoving);
        }

        public override void ProcessNewPosition(ChartWindow window, double x, double y, ChartCashItemSeries cashItemSeries = null)
        {
            // Set before the permission check, so the marker turns gray and unselectable even when
            // the move is refused.
            TradeWasModified = true;
            if (AllowModify)
            {
                base.ProcessNewPosition(window, x, y, cashItemSeries);

                // Screen Y is turned into data Y, then reverted from relative or log scale so
                // MovingPrice is a real price.
                switch (cashItemSeries?.settings.DataType ?? ChartCashItemSeriesDataType.Absolute)
                {
                    case ChartCashItemSeriesDataType.Absolute:
                        MovingPrice = window.PointsConverter.GetDataY(y);
                        break;
                    case ChartCashItemSeriesDataType.Relative:
                        MovingPrice = cashItemSeries.settings.relativeDataConverter.Revert(window.PointsConverter.GetDataY(y));
                        break;
                    case ChartCashItemSeriesDataType.Log:
                        MovingPrice = cashItemSeries.settings.logDataConverter.Revert(window.PointsConverter.GetDataY(y));
                        break;
                }

                // Stored so Draw can place the marker exactly under the cursor rather than at a
                // re-projected price.
                movingScreenY = y;

                // A position-bound level is checked against the position's current price. For a
                // buy position, an SL above it or a TP below it is an error, and sells are
                // mirrored.
                if (TradingOrder != null)
                {
                    if (isSl)
                        controlButton.ErrorMode = ParentPosition.Side == Side.Buy ? MovingPrice > ParentPosition.CurrentPrice : MovingPrice < ParentPosition.CurrentPrice;
                    else
                        controlButton.ErrorMode = ParentPosition.Side == Side.Buy ? MovingPrice < ParentPosition.CurrentPrice : MovingPrice > ParentPosition.CurrentPrice;
                }
                else
                {
                    // A bracket level is checked against the parent's entry price after tick
                    // rounding, and equality also counts as an error. For example, a buy entry at
                    // 100 rejects an SL at 100 or above and a TP at 100 or below.
                    var openPrice = ParentOrderPrice;
                    var mmodfd = (TradingOrder ?? ParentOrder).Symbol.RoundPriceToTickSize(MovingPrice);
                    if (isSl)
                        controlButton.ErrorMode = ParentOrder.Side == Side.Buy ? mmodfd >= openPrice : mmodfd <= openPrice;
                    else
                        controlButton.ErrorMode = ParentOrder.Side == Side.Buy ? mmodfd <= openPrice : mmodfd >= openPrice;
                }
                // The last drag price is kept as pendingPrice so it survives ResetMouse at mouse
                // release.
                if (MovingPrice != -1)
                    pendingPrice = MovingPrice;
            }

            // Hover is refreshed at the new cursor position so the cursor and highlight follow the
            // drag.
            controlButton.CheckIsMouseIn(new Point((int)x, (int)y));
        }

        /// <summary>
        /// A drop in error mode discards the change and re-reads the order. Otherwise the dropped
        /// price becomes a modification request that must be confirmed. The finally block always
        /// resets the mouse and releases the control, but pendingPrice is kept for the confirmation
        /// flow.
        /// </summary>
        public override void ProcessMoveFinish()
        {
            try
            {
                base.ProcessMoveFinish();

                if (controlButton.ErrorMode)
                {
                    ResetModification();
                    Updated();
                    return;
                }

                // These callbacks let the base confirmation flow restore the marker on cancel or
                // reset.
                cancel = ProcessCancelTool;
                reset = ResetModification;

                // Only a drag that the control captured produces a request; otherwise the method
                // just falls through to the finally block.
                if (controlButton.IsMouseCaptured)
                {
                    var symbol = (ParentOrder ?? TradingOrder).Symbol;
                    double sl_tp = symbol.RoundPriceToTickSize(MovingPrice);
                    // Cleared first so a request left from an earlier modification can never be
                    // confirmed again.
                    orderParameters = null;

                    if (TradingOrder == null)
                    {
                        orderParameters = new ModifyOrderRequestParameters(ParentOrder) { SendingSource = myRenderer.Chart.SendingSource };

                        if (isSl)
                        {
                            // An existing SL keeps its measurement. An offset SL becomes a tick
                            // distance from the entry price, with the argument order swapped by
                            // side to mirror the sign flip in Price, and it keeps its trailing
                            // flag.
                            if (ParentOrder.StopLoss != null)
                            {
                                if (ParentOrder.StopLoss.PriceMeasurement == PriceMeasurement.Absolute)
                                    orderParameters.StopLoss = SlTpHolder.CreateSL(sl_tp, PriceMeasurement.Absolute, false);
                                else
                                {
                                    var openPrice = ParentOrderPrice;
                                    double ticks = ParentOrder.Side == Side.Buy ? symbol.CalculateTicks(sl_tp, openPrice) : symbol.CalculateTicks(openPrice, sl_tp);
                                    orderParameters.StopLoss = SlTpHolder.CreateSL(ticks, PriceMeasurement.Offset, isTrailingStop);
                                }
                            }
                            else
                            {
                                // When dragging the SL marker of a parent that has no stop-loss,
                                // a stop-loss is placed at the dropped price if a take-profit
                                // exists. If neither exists, the parameters carry no bracket change.
                                if (ParentOrder.TakeProfit != null)
                                {
                                    // A new SL uses the order type's SL/TP measurement and is
                                    // never trailing.
                                    if (ParentOrder.OrderType.SLTPPriceMeasurement != PriceMeasurement.Offset)
                                        orderParameters.StopLoss = SlTpHolder.CreateSL(sl_tp, PriceMeasurement.Absolute, false);
                                    else
                                    {
                                        var openPrice = ParentOrderPrice;
                                        double ticks = ParentOrder.Side == Side.Buy ? symbol.CalculateTicks(sl_tp, openPrice) : symbol.CalculateTicks(openPrice, sl_tp);
                                        orderParameters.StopLoss = SlTpHolder.CreateSL(ticks, PriceMeasurement.Offset, false);
                                    }
                                }

                            }

                        }
                        else
                        {
                            // For a parent without a take-profit no TakeProfit is set, but the
                            // request still exists, so the confirmation is still shown.
                            if (ParentOrder.TakeProfit != null)
                            {
                                if (ParentOrder.TakeProfit.PriceMeasurement == PriceMeasurement.Absolute)
                                    orderParameters.TakeProfit = SlTpHolder.CreateTP(sl_tp, PriceMeasurement.Absolute);
                                else
                                {
                                    var openPrice = ParentOrderPrice;
                                    // The argument order is the reverse of the SL case because a
                                    // TP lies on the other side of the entry.
                                    double ticks = ParentOrder.Side == Side.Buy ? symbol.CalculateTicks(openPrice, sl_tp) : symbol.CalculateTicks(sl_tp, openPrice);
                                    orderParameters.TakeProfit = SlTpHolder.CreateTP(ticks, PriceMeasurement.Offset);
                                }
                            }
                        }
                    }
                    else if (!string.IsNullOrEmpty(TradingOrder.PositionId))
                    {
                        // A separate order without a PositionId builds no request, so the null
                        // check below just refreshes the marker.
                        orderParameters = new ModifyOrderRequestParameters(TradingOrder) { SendingSource = myRenderer.Chart.SendingSource };
                        if (isTrailingStop)
                        {
                            // A trailing stop is moved by changing its trail offset: the tick
                            // distance between the position's current price and the dropped price.
                            var ticks = TradingOrder.Side == Side.Buy ? symbol.CalculateTicks(ParentPosition.CurrentPrice, sl_tp) : symbol.CalculateTicks(sl_tp, ParentPosition.CurrentPrice);
                            orderParameters.TrailOffset = ticks;
                        }
                        else if (isSl)
                            orderParameters.TriggerPrice = sl_tp;
                        else
                            orderParameters.Price = sl_tp;
                    }

                    if (orderParameters == null)
                    {
                        Updated();
                        return;
                    }

                    // The answer arrives in OnConfirmationCallback; until then pendingPrice keeps
                    // the marker at the drop point.
                    Application.Instance.Notifications.ShowConfirmation(GetConfirmationMessageText(), OnConfirmationCallback, MembersResolver.ConfirmationCaption);
                }

                return;
            }
            catch (Exception)
            {
                // Any failure while building the request restores the marker as if the drag had
                // been cancelled.
                ProcessCancelTool();
            }
            finally
            {
                ResetMouse();

                // Releases the control's mouse capture on every path, including the early returns
                // and the exception path.
                controlButton.ProcessMouseUp();
            }
        }

        /// <summary>
        /// Updated runs while pendingPrice is still set, so it refreshes the cached point without
        /// calling CancelMoving. ResetModification then clears the pending state.
        /// </summary>
        void ProcessCancelTool()
        {
            Updated();
            ResetModification();
        }

        public override void ProcessClick()
        {
            // A click counts only when the button is released over the same region where it was
            // pressed.
            var result = toolSelection.MouseDownHover == toolSelection.CurrentHover;
            if (result)
            {
                switch (toolSelection.MouseDownHover)
                {
                    case ToolSelectionType.None:
                    case ToolSelectionType.Line:
                    case ToolSelectionType.Info:
                    case ToolSelectionType.Trailing:
                        break;
                    case ToolSelectionType.Collapse:
                    case ToolSelectionType.Icon:
                        Collapsed = !Collapsed;
                        break;
                    // The action button forwards TradingOrder, which is null for bracket markers;
                    // a lock shows the lock message instead.
                    case ToolSelectionType.Action:
                        if (Utils.LockTrading)
                            ShowLockTradingMessage();
                        else
                            getOrderParameters.ChartVisualTrading(TradingOrder, ChartTradingOperation.ActionButton, null);
                        break;
                }
            }

            // Runs for every click so no pressed region carries over to the next one.
            ResetMouse();
        }

        internal override void HandleMouseDown(ChartMouseNativeEventArgs args)
        {
            // The base records the mouse-down first; the control then checks its own press, such
            // as the start of a drag capture.
            base.HandleMouseDown(args);
            controlButton.CheckMouseDown(args);
        }

        /// <summary>
        /// Clears only the drag-result state; MovingPrice and ErrorMode are cleared by ResetMouse.
        /// </summary>
        protected void ResetModification()
        {
            pendingPrice = -1;
            parentCachedPrice = -1;
            movingScreenY = -1;

            TradeWasModified = false;
        }

        protected override void ResetMouse()
        {
            toolSelection.MouseDownHover = ToolSelectionType.None;
            controlButton.ErrorMode = false;
            MovingPrice = -1;
            // movingScreenY is kept while a dropped price awaits confirmation; otherwise the
            // marker would jump back before the answer.
            if (pendingPrice == -1d)
                movingScreenY = -1;
        }

        internal override NativeCursors GetCursor(ChartMouseNativeEventArgs e)
        {
            // The vertical resize cursor shows over the control body, but not in error mode.
            if (!controlButton.ErrorMode && controlButton.IsBodyHovered)
                return NativeCursors.HSplit;
            return NativeCursors.None;
        }

        internal override string GetToolTipText(ChartMouseNativeEventArgs e)
        {
            string result = string.Empty;
            // Info gives a localized hint. Other hovered regions set null and fall through to the
            // base tooltip, as does an empty result for None.
            switch (toolSelection.CurrentHover)
            {
                case ToolSelectionType.None:
                    break;
                case ToolSelectionType.Info:
                    result = loc._("Нажмите, нажмите найти больше", null, Resources.BUCK);
                    break;

                default:
                    result = null;
                    break;
            }
            if (!string.IsNullOrEmpty(result))
                return result;
            return base.GetToolTipText(e);
        }

        public override void Dispose()
        {
            base.Dispose();
        }

        /// <summary>
        /// In error mode this returns the error text and an empty string. Otherwise it returns four
        /// strings: distance value, unit, PnL and level price, using an empty string for any part
        /// the PnL type leaves out.
        /// </summary>
        public override List<string> DescriptionText()
        {
            if (controlButton.ErrorMode)
                return new List<string>() { loc._("Вы не можете разместить SL/TP за позицией", null, Resources.BUCK), string.Empty };

            Symbol symbol;
            Account account;
            Side side;
            double quantity, parentOrderPrice;
            // A bracket measures from the parent's entry price and quantity; a position-bound
            // order measures from the position's open price and quantity.
            if (ParentOrder != null)
            {
                symbol = ParentOrder.Symbol;
                account = ParentOrder.Account;
                side = ParentOrder.Side;
                quantity = ParentOrder.TotalQuantity;
                parentOrderPrice = ParentOrderPrice;
            }
            else
            {
                symbol = ParentPosition.Symbol;
                account = ParentPosition.Account;
                side = ParentPosition.Side;
                quantity = ParentPosition.Quantity;
                parentOrderPrice = ParentPosition.OpenPrice;
            }

            var openPrice = parentOrderPrice;
            // A moved or cached parent price overrides the entry, and a moved price is rounded to
            // tick size first.
            if (parentMovePrice != -1.0d)
                openPrice = symbol.RoundPriceToTickSize(parentMovePrice);
            else if (parentCachedPrice != -1.0d)
                openPrice = parentCachedPrice;

            // The level price prefers the live drag price, then the pending dropped price, then
            // Price. For example, after a drop at 101.3 with MovingPrice back at -1, 101.3 is used
            // after rounding.
            var filler = MovingPrice;
            if (MovingPrice == -1.0d && pendingPrice != -1.0d)
                filler = pendingPrice;
            else filler = MovingPrice;
            if (filler == -1)
                filler = Price;

            if (filler != -1)
                filler = symbol.RoundPriceToTickSize(filler);
            var results = new List<string>();

            var currTick = filler != -1 ? filler : Price;

            if (style.PnLType == ChartTradingToolsRendererPnlType.Ticks || style.PnLType == ChartTradingToolsRendererPnlType.TicksAndCurrency)
            {
                // The price difference is taken in decimal to avoid binary rounding noise before
                // it is converted into ticks from the open price.
                decimal differenceInPrice = (decimal)filler - (decimal)openPrice;
                var differenceInPriceTicks = (double)symbol.CalculateTicks(openPrice, differenceInPrice);
                results.Add(differenceInPriceTicks.FormatPriceWithMaxPrecision());
                results.Add(loc._("tk.", null, Resources.BUCK));
            }
            else if (style.PnLType == ChartTradingToolsRendererPnlType.Points)
            {
                results.Add(symbol.GetFormattedPoints(side, filler, openPrice));
                results.Add(loc._("Points", null, Resources.BUCK));
            }
            else
            {
                results.Add(string.Empty);
                results.Add(string.Empty);
            }

            if (style.PnLType == ChartTradingToolsRendererPnlType.Currency || style.PnLType == ChartTradingToolsRendererPnlType.TicksAndCurrency)
            {
                // PnL is the result of closing the quantity at the level price from the chosen
                // open price.
                var pnl = Core.Instance.CalculatePnL(new PnLRequestParameters
                {
                    Symbol = symbol,
                    Account = account,
                    OpenPrice = openPrice,
                    Side = side,
                    Quantity = quantity,
                    ClosePrice = currTick
                });

                // When the core returns no net PnL, PositionTextResolver builds the text from the
                // same prices and quantity.
                if (pnl?.NetPnL == null)
                    results.Add(PositionTextResolver.GetValue(symbol, side, openPrice, currTick, quantity));
                else
                    results.Add(pnl.NetPnL.Format());
            }
            else
                results.Add(string.Empty);

            results.Add(symbol.FormatPrice(currTick));
            return results;
        }

        /// <summary>
        /// Bracket edits use the base message. For a separate order, an SL edit describes the new
        /// request next to the position's existing TP, and a TP edit describes the existing SL next
        /// to the new TP price.
        /// </summary>
        protected override string GetConfirmationMessageText()
        {
            if (TradingOrder == null)
                return base.GetConfirmationMessageText();

            // Reads orderParameters, so it must be called after the request is built, as
            // ProcessMoveFinish and OnModifySltp both do.
            Symbol symbol = TradingOrder.Symbol;
            string slTpText = string.Empty;

            if (isSl)
            {
                var tp = ParentPosition.TakeProfit;
                string tpText = string.Empty;
                if (tp != null)
                {
                    tpText = string.Format(loc._("ТП {0}", null, Resources.BUCK), symbol.FormatPrice(tp.Price));
                }
                // A StopLimit request type means trailing and is shown as a tick offset; otherwise
                // the new trigger price is shown.
                string modeSl = orderParameters.OrderType.Behavior == OrderTypeBehavior.StopLimit ? loc._("ТС ТРЕЙЛИНГ СТОП (+-смещения):", null, Resources.BUCK) : loc._("СЛ:", null, Resources.BUCK);
                string slStr = orderParameters.OrderType.Behavior == OrderTypeBehavior.StopLimit ? symbol.FormatOffset(orderParameters.TrailOffset, "tk.") : symbol.FormatPrice(orderParameters.TriggerPrice);
                slTpText = $"{modeSl} {slStr}\n{tpText}";
            }
            else
            {
                var sl = ParentPosition.StopLoss;
                string slText = string.Empty;
                if (sl != null)
                {
                    // The existing SL is labelled trailing by its StopLimit behaviour, the same
                    // rule isTrailingStop uses.
                    var isTs = sl.OrderType.Behavior == OrderTypeBehavior.StopLimit;
                    string modeSl = isTs ? loc._("ТС ТРЕЙЛИНГ СТОП (+-смещения):", null, Resources.BUCK) : loc._("СЛ:", null, Resources.BUCK);
                    string slStr = isTs ? symbol.FormatOffset(sl.TrailOffset, "tk.") : symbol.FormatPrice(sl.TriggerPrice);
                    slText = $"{modeSl} {slStr}";
                }

                slTpText = string.Format(loc._("{0} ТП {1}", null, Resources.BUCK), slText, symbol.FormatPrice(orderParameters.Price));
            }

            return string.Format(loc._("Вы подтверждаете модификацию SL/TP заявки для позиции: {0}{1}{2} - {3}?", null, Resources.BUCK),
                TradingOrder.PositionId ?? MembersResolver.EmptyPositionId, symbol, slTpText,
                TradingOrder.Account.ToString(), MembersResolver.ConfirmationSuffix);
        }

        private void OnCloseSltp(object sender, EventArgs e)
        {
            // While trading is locked, only the lock message is shown and nothing is cancelled.
            if (Utils.LockTrading)
            {
                ShowLockTradingMessage();
                return;
            }

            // The handler is told about the removal before the command runs, using ParentOrder,
            // which is null for position-bound markers.
            getOrderParameters.ChartVisualTrading(ParentOrder, isSl ? ChartTradingOperation.RemoveSL : ChartTradingOperation.RemoveTP, null);
            TradeWasModified = true;

            // A bracket level is removed by cancelling the parent's SL or TP bracket; a separate
            // order is removed by cancelling that order.
            if (TradingOrder == null)
                myRenderer.Chart.CommandProcessor.ExecuteCommand(new CancelBracketChartCommand(ParentOrder, isSl ? CloseOrderType.StopLoss : CloseOrderType.TakeProfit));
            else
                myRenderer.Chart.CommandProcessor.ExecuteCommand(new CancelOrderChartCommand(myRenderer.Chart, TradingOrder));
            // The modified flag is cleared right after the command returns, so it covers only the
            // command's execution.
            TradeWasModified = false;
        }

        /// <summary>
        /// Flips trailing on or off and sends the change through the same confirmation as a drag.
        /// </summary>
        private void OnModifySltp(object sender, EventArgs e)
        {
            var symbol = (ParentOrder ?? TradingOrder).Symbol;
            ModifyOrderRequestParameters orderParameters = null;

            if (ParentOrder != null)
            {
                orderParameters = new ModifyOrderRequestParameters(ParentOrder) { SendingSource = myRenderer.Chart.SendingSource };
                // Turning trailing on needs an offset SL. An offset SL keeps its ticks, and an
                // absolute SL price becomes ticks from the entry price.
                if (!isTrailingStop)
                {
                    if (orderParameters.StopLoss.PriceMeasurement == PriceMeasurement.Offset)
                        orderParameters.StopLoss = SlTpHolder.CreateSL(ParentOrder.StopLoss.Price, PriceMeasurement.Offset, true);
                    else
                    {
                        var openPrice = ParentOrderPrice;
                        var ticks = ParentOrder.Side == Side.Buy ? symbol.CalculateTicks(ParentOrder.StopLoss.Price, openPrice) : symbol.CalculateTicks(openPrice, ParentOrder.StopLoss.Price);
                        orderParameters.StopLoss = SlTpHolder.CreateSL(ticks, PriceMeasurement.Offset, true);
                    }
                }
                else
                {
                    // Turning trailing off keeps the offset when the order type measures SL/TP in
                    // offsets. Otherwise the offset is turned back into an absolute price on the
                    // loss side of the entry; for example, a buy at 100 with 20 ticks gives
                    // CalculatePrice(100, -20).
                    if (ParentOrder.OrderType.SLTPPriceMeasurement == PriceMeasurement.Offset)
                        orderParameters.StopLoss = SlTpHolder.CreateSL(ParentOrder.StopLoss.Price, PriceMeasurement.Offset, false);
                    else
                    {
                        var openPrice = ParentOrderPrice;
                        var offs = ParentOrder.Side == Side.Buy ? -1 : 1;
                        var price = symbol.CalculatePrice(openPrice, offs * orderParameters.StopLoss.Price);
                        orderParameters.StopLoss = SlTpHolder.CreateSL(price, PriceMeasurement.Absolute, false);
                    }
                }
            }
            else if (ParentPosition != null)
            {
                orderParameters = new ModifyOrderRequestParameters(TradingOrder) { SendingSource = myRenderer.Chart.SendingSource };
                OrderTypeBehavior behavior;
                // A stop becomes a StopLimit (trailing) whose offset is the tick distance from the
                // current price to the trigger; a trailing order becomes a plain Stop at its
                // current trigger.
                if (!isTrailingStop)
                {
                    var currTick = ParentPosition.CurrentPrice;
                    var ticks = TradingOrder.Side == Side.Buy ? symbol.CalculateTicks(currTick, TradingOrder.TriggerPrice) : symbol.CalculateTicks(TradingOrder.TriggerPrice, currTick);
                    behavior = OrderTypeBehavior.StopLimit;
                    orderParameters.TrailOffset = ticks;
                }
                else
                {
                    behavior = OrderTypeBehavior.Stop;
                    orderParameters.TriggerPrice = TradingOrder.TriggerPrice;
                }

                // The new type is the first order type on the position's connection with the
                // wanted behaviour and the CloseOrder usage flag; if none is found, OrderTypeId
                // becomes null.
                var orderType = Core.Instance.Connections[ParentPosition.ConnectionId]?.BusinessObjects?.OrderTypes?.FirstOrDefault(x => x.Behavior == behavior && (x.Usage & OrderTypeUsage.CloseOrder) == OrderTypeUsage.CloseOrder);
                orderParameters.OrderTypeId = orderType?.Id;
            }

            // Stored in the shared field because GetConfirmationMessageText and the confirmation
            // callback read it from there.
            this.orderParameters = orderParameters;
            Application.Instance.Notifications.ShowConfirmation(GetConfirmationMessageText(), OnConfirmationCallback, MembersResolver.ConfirmationCaption);
        }

        /// <summary>
        /// Theme changes are forwarded so the control redraws in the new colours.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            controlButton?.OnThemeChanged();
        }

        /// <summary>
        /// Localization is forwarded so the control's own text is refreshed too.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            controlButton?.Localize();
        }

        public override void SetErrorMode(bool errorMode)
        {
            // Error mode lives in the control and drives the cursor, the info text and the drop
            // rejection.
            if (controlButton != null) controlButton.ErrorMode = errorMode;
            base.SetErrorMode(errorMode);
        }

        // ITradingToolVisualGroupingSupport
        void ITradingToolVisualGroupingSupport.InitiateGroupState()
        {
            // Inside a group the control hides its own price line, and the marker is flagged as
            // grouped.
            controlButton.DrawPriceLine = false;
            InGroup = true;
        }

        /// <summary>
        /// Leaving a group clears the shifted Y and restores the price pointer and the control's
        /// price line.
        /// </summary>
        void ITradingToolVisualGroupingSupport.ResetGroupState(TradingToolsAlignment alignment)
        {
            ((ITradingToolVisualGroupingSupport)this).ShiftedYCoord = null;
            DrawPointer = true;
            controlButton.DrawPriceLine = true;
            InGroup = false;
        }

        /// <summary>
        /// Lets grouping hide this marker's price-scale pointer while Draw still runs.
        /// </summary>
        private bool drawPointer = true;
        public bool DrawPointer { get => drawPointer; set => drawPointer = value; }

        /// <summary>
        /// Y chosen by visual grouping; Draw uses it minus 1 when no drag is active, and null means
        /// use the projected price.
        /// </summary>
        int? offset = null;
        int? ITradingToolVisualGroupingSupport.ShiftedYCoord { get => offset; set => offset = value; }

        /// <summary>
        /// When the parent group is collapsed by grouping, this marker's bind lines are skipped.
        /// </summary>
        private bool collapsedByGroup = false;
        public bool CollapsedByGroup { get => collapsedByGroup; set => collapsedByGroup = value; }

        private bool inGroup = false;
        public bool InGroup { get => inGroup; set => inGroup = value; }
        /// <summary>
        /// Grouping reads the cached price from Updated and the projected Y, so it sees the level's
        /// real position rather than the shifted one.
        /// </summary>
        double ITradingToolVisualGroupingSupport.OriginalPrice { get => dataCacheTool.Points[0][1]; }
        int ITradingToolVisualGroupingSupport.OriginalYCoord => screenPoints[0][1];
        Pen ITradingToolVisualGroupingSupport.PriceLinePen => controlButton?.GetOrSetPen();
        /// <summary>
        /// Right edge of the control, available to grouping as the marker's horizontal extent.
        /// </summary>
        int ITradingToolVisualGroupingSupport.MaxX => controlButton.Rectangle.Right;
    }
}
