/*
 * Shows an open trading position on a mobile chart as a tool whose stop-loss and take-profit
 * handles can be dragged, and turns those drags into close orders that the user must confirm. The
 * constructor wraps the position in a TradingObjectController, subscribes to the symbol's quotes
 * and calls Updated so the cached anchor point holds the open time and price. DescriptionText
 * builds the label lines from the renderer's PnL display mode, using tags that Localize fills in.
 * ProcessMoveFinish reads which handle the controller captured, builds order parameters and a
 * level summary, then opens a confirmation whose text comes from GetConfirmationMessageText and
 * whose answer goes to OnConfirmationCallback. Dispose removes the quote subscription.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using TradingPlatform.PresentationLayer.Mobile.Chart.Foundations;
using TradingPlatform.PresentationLayer.Mobile.Chart.Renderers;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Mobile.Chart.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using System.Linq;
using System.Drawing.Drawing2D;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using static TradingPlatform.PresentationLayer.Renderers.Chart.TradingToolViewBase;
using TradingPlatform.PresentationLayer.Mobile.Chart.Renderers.Chart.Commands.Trading;
using ChartUtils = TradingPlatform.PresentationLayer.Renderers.Chart.Utils;

namespace TradingPlatform.PresentationLayer.Mobile.Chart.Tools.Model.Chart.TradingTools
{
    partial class PositionTradingToolView : ChartTradingTool
    {
        /// <summary>
        /// Separator between label parts; it is appended twice when a currency part is followed by
        /// a ticks part.
        /// </summary>
        private const char SpaceSymbol = ' ';

        /// <summary>
        /// Source of the price, side, quantity, PnL and identity used by every member below.
        /// </summary>
        public readonly BusinessLayer.Position position;

        /// <summary>
        /// Level summary built by ProcessMoveFinish and read by GetConfirmationMessageText; it is
        /// cleared at the start of each move finish so an earlier summary is not reused.
        /// </summary>
        private string confirmationLevelInfo;
        private StyleSettings styleSettings;

        /// <summary>
        /// Localized labels set by Localize; until it runs they are null, and StringBuilder appends
        /// nothing for a null string.
        /// </summary>
        private string strGross;
        private string strNet;
        private string strTicks;
        private string strPoints;

        /// <summary>
        /// The base controller field under a second name, used for SL/TP capture and hover state.
        /// </summary>
        private TradingObjectControl PositionController => tradingObjectController;

        /// <summary>
        /// The tool is anchored at the open price, which Updated copies into the cached point.
        /// </summary>
        public override double Price => position.OpenPrice;

        public override bool Visible => myRenderer != null && myRenderer.ShowPositions;

        /// <summary>
        /// A position has no order to cancel and its own line cannot be dragged, so only the SL/TP
        /// handles and closing remain active.
        /// </summary>
        protected override bool AllowCancelOrder => false;
        protected override bool AllowModify => false;

        /// <summary>
        /// Asks the trading rules on every read; only an Allowed status enables closing, and a null
        /// position disables it.
        /// </summary>
        protected override bool AllowClosePosition
            => position != null && TradingOperations.IsAllowed(TradingOperation.ClosePosition, new TradingOperationParameters { Position = position }).Status == TradingOperationStatus.Allowed;

        protected override bool AlreadyHasTP => position.TakeProfit != null;
        protected override bool AlreadyHasSL => position.StopLoss != null;

        /// <summary>
        /// New SL/TP levels are compared against the current market price, not the open price.
        /// </summary>
        public override double SlTpComparePrice => position.CurrentPrice;

        public PositionTradingToolView(
            BusinessLayer.Position position,
            IGetOrderParameters orderParameters,
            ChartTradingToolsRenderer myRenderer,
            StyleSettings styleSettings,
            BracketsTradingToolStyle bracketsStyle)
            :
            base(position, orderParameters, myRenderer, styleSettings, bracketsStyle)
        {
            this.position = position;
            this.styleSettings = styleSettings;
            // The controller gets the same position, renderer and styles, so its handles match
            // this tool.
            tradingObjectController = new TradingObjectController(
                this.position,
                myRenderer,
                this.styleSettings,
                bracketsStyle);

            // Closing from the controller is routed to PositionController_OnClose.
            tradingObjectController.OnClose += PositionController_OnClose;

            // Fills side and anchor point before the first draw.
            Updated();

            // Undone in Dispose; while it stays attached, the symbol's event keeps a reference to
            // this view.
            position.Symbol.NewQuote += OnSymbolNewQuote;
        }

        private void OnSymbolNewQuote(Symbol symbol, Quote quote)
        {
        }

        public override void Dispose()
        {
            if (position != null)
            {
                // Detach from the quote event before the base cleanup runs.
                position.Symbol.NewQuote -= OnSymbolNewQuote;
            }
            base.Dispose();
        }

        public override string ID
        {
            get
            {
                // A placeholder stands in for the ID when there is no position.
                return position?.Id ?? "<EMPTY>";
            }
        }

        /// <summary>
        /// Returns three lines: signed quantity, PnL text and formatted open price.
        /// </summary>
        public override List<string> DescriptionText()
        {
            StringBuilder descr = new StringBuilder();

            bool showCurrency = false;
            bool showCurrencyOnly = false;
            bool showCurrencyGross = false;
            bool showCurrencyNet = false;
            bool showTicks = false;

            // Maps the display mode to flags. showCurrencyOnly accepts net or gross PnL,
            // preferring net; the Net and Gross modes accept only their own kind.
            switch (myRenderer.PnLType)
            {
                case ChartTradingToolsRendererPnlType.Currency:
                    showCurrency = true;
                    showCurrencyOnly = true;
                    break;
                // Ticks
                case ChartTradingToolsRendererPnlType.Ticks:
                    showTicks = true;
                    break;
                case ChartTradingToolsRendererPnlType.TicksAndCurrency:
                    showCurrency = true;
                    showCurrencyOnly = true;
                    showTicks = true;
                    break;
                case ChartTradingToolsRendererPnlType.CurrencyGross:
                    showCurrency = true;
                    showCurrencyGross = true;
                    break;
                case ChartTradingToolsRendererPnlType.CurrencyNet:
                    showCurrency = true;
                    showCurrencyNet = true;
                    break;
                case ChartTradingToolsRendererPnlType.TicksAndCurrencyGross:
                    showTicks = true;
                    showCurrency = true;
                    showCurrencyGross = true;
                    break;
                case ChartTradingToolsRendererPnlType.TicksAndCurrencyNet:
                    showCurrency = true;
                    showTicks = true;
                    showCurrencyNet = true;
                    break;
                // PnlType.None
                default:
                    showCurrency = false;
                    break;
            }

            if (showCurrency)
            {
                PnLItem pnl = null;
                string tag = string.Empty;
                // Net wins when both qualify. Example: in CurrencyNet mode with NetPnL null, the
                // gross branch is also skipped because showCurrencyGross is false, so no currency
                // part appears; in Currency mode it falls back to gross.
                if ((showCurrencyOnly || showCurrencyNet) && position.NetPnL != null)
                {
                    pnl = position.NetPnL;
                    tag = strNet;
                }
                else if ((showCurrencyOnly || showCurrencyGross) && position.GrossPnL != null)
                {
                    pnl = position.GrossPnL;
                    tag = strGross;
                }

                if (pnl != null)
                {
                    descr.Append(tag).Append(SpaceSymbol).Append(pnl.Format());
                    // Two spaces separate the currency part from the ticks part that follows.
                    if (showTicks)
                        descr.Append(SpaceSymbol, 2);
                }
            }
            // Every tick mode appends gross PnL in ticks, even the Net modes; e.g.
            // TicksAndCurrencyNet gives the net tag, space, net PnL, two spaces, gross ticks,
            // space, ticks label.
            switch (myRenderer.PnLType)
            {
                // Ticks
                case ChartTradingToolsRendererPnlType.Ticks:
                case ChartTradingToolsRendererPnlType.TicksAndCurrency:
                case ChartTradingToolsRendererPnlType.TicksAndCurrencyGross:
                case ChartTradingToolsRendererPnlType.TicksAndCurrencyNet:
                    descr.Append(position.GrossPnLTicks).Append(SpaceSymbol).Append(strTicks);
                    break;
                // Points
                case ChartTradingToolsRendererPnlType.Points:
                    // Points are measured between the open and the current price for the
                    // position's side.
                    string points = position.Symbol.GetFormattedPoints(position.Side, position.CurrentPrice, position.OpenPrice);
                    descr.Append(points).Append(SpaceSymbol).Append(strPoints);
                    break;
            }
            // Sell positions show a negated quantity, so 3 sold shows as -3; lots or units follow
            // the application setting for the symbol type.
            return new List<string> {
                position.Symbol.FormatQuantity(position.Side == Side.Buy ? position.Quantity : -position.Quantity,
                                               Application.Instance.NeedDisplayQuantityInLots(position.Symbol.SymbolType),
                                               false),
                descr.ToString(),
                position.Symbol.FormatPrice(position.OpenPrice)};
        }

        /// <summary>
        /// Refreshes direction and anchor; point 0 holds the open time in ticks at index 0 and the
        /// price at index 1.
        /// </summary>
        public override void Updated()
        {
            if (position == null)
            {
                return;
            }

            tradingObjectController.IsBuy = (position.Side == Side.Buy);
            dataCacheTool.Points[0][0] = position.OpenTime.Ticks;
            dataCacheTool.Points[0][1] = Price;
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartRendererDrawingAdvancedParams param)
        {
            // Nothing is drawn while the renderer hides positions.
            if (myRenderer == null || !myRenderer.ShowPositions) return;
            base.Draw(gr, window, param);
        }

        public override SolidBrush PriceScaleMarkerBrush()
        {
            // Only the Single scheme keeps the base brush; other schemes colour by PnL.
            if (styleSettings.ColoringScheme == ColoringScheme.Single)
            {
                return base.PriceScaleMarkerBrush();
            }
            // The colour follows gross profit or loss, and zero counts as a loss. A missing
            // GrossPnL also counts as a loss.
            return (position.GrossPnL?.Value > 0) ? styleSettings.ProfitPriceScaleMarkerBrush : styleSettings.LossPriceScaleMarkerBrush;
        }

        public override SolidBrush PriceScaleMarkerFontBrush()
        {
            if (styleSettings.ColoringScheme == ColoringScheme.Single)
            {
                return base.PriceScaleMarkerFontBrush();
            }
            // Text colour follows the same rule as the marker brush, so zero or missing gross PnL
            // uses the loss brush.
            return (position.GrossPnL?.Value > 0) ? styleSettings.ProfitPriceScaleMarkerFontBrush : styleSettings.LossPriceScaleMarkerFontBrush;
        }

        public override void ProcessMoveFinish()
        {
            try
            {
                // Restores reset and cancel from their saved values and clears the summary before
                // any branch runs.
                reset = reset_;
                confirmationLevelInfo = string.Empty;
                // Records whether the mouse was over the tool when the button went down.
                mouseOnTool = orderToolSelection.MouseDownHover;

                // In error mode the drag is dropped: default handling, both confirmation flags and
                // the modified flag cleared, mouse reset, and no order built.
                if (tradingObjectController.ErrorMode)
                {
                    base.ProcessMoveFinish();
                    actionWithSLConfirmation = false;
                    actionWithTPConfirmation = false;
                    TradeWasModified = false;
                    ResetMouse();
                    return;
                }

                cancel = cancel_;

                var sym = position.Symbol;
                // A closing order takes the opposite side, so a Buy position is closed by a Sell.
                var side = (position.Side == Side.Buy) ? Side.Sell : Side.Buy;

                if (tradingObjectController.IsMouseCaptured || PositionController.IsSlCaptureMouse || PositionController.IsTpCaptureMouse)
                {
                    if (PositionController.IsSlCaptureMouse)
                    {
                        //round price (scaled price)
                        PositionController.CurrentSLPrice = sym.RoundPriceToTickSize(PositionController.CurrentSLPrice);

                        // Picks the connection's first Stop type that can close positions; if none
                        // is found, OrderTypeId stays null.
                        var orderType = Core.Instance.Connections[position.ConnectionId]?.BusinessObjects?.OrderTypes?
                                .FirstOrDefault(a => a.Behavior == OrderTypeBehavior.Stop && (a.Usage & OrderTypeUsage.CloseOrder) == OrderTypeUsage.CloseOrder);
                        // The chart's current order settings supply the source, time in force and
                        // expiry.
                        var parameters = myRenderer.ChartControl.CurrentPlaceOrderParameters(orderType);

                        // A stop close order for the full quantity, tied to the position ID and
                        // triggered at the rounded drag price.
                        orderParameters = new PlaceOrderRequestParameters
                        {
                            Account = position.Account,
                            Symbol = position.Symbol,
                            PositionId = position.Id,
                            Quantity = position.Quantity,
                            Side = side,
                            OrderTypeId = orderType != null ? orderType.Id : null,
                            TriggerPrice = PositionController.CurrentSLPrice,
                            SendingSource = parameters.SendingSource,
                            TimeInForce = parameters.TimeInForce,
                            ExpirationTime = parameters.ExpirationTime
                        };

                        // The settings the stop type defines itself are collected so that matching
                        // extra parameters, and order consolidation, are left out of the copied
                        // list.
                        var confirmationOrder = new StopOrderType(TimeInForce.Day).GetOrderSettings(orderParameters,
                            new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(orderParameters.Symbol.SymbolType) });

                        orderParameters.AdditionalParameters = (from p in parameters.AdditionalParameters
                                                                where confirmationOrder.All(a => a.Name != p.Name) && p.Name != Loc.OrderConsolidation
                                                                select p).ToArray();
                        Order tp = position.TakeProfit;
                        string tpString = string.Empty;
                        if (tp != null)
                        {
                            tpString = $" {Loc.TP}: {sym.FormatPrice(tp.Price)}";
                        }

                        // Summary holds the SL label with the new trigger price, a bar, then the
                        // existing TP label and price if a take profit exists.
                        confirmationLevelInfo = $" {Loc.SL}: {sym.FormatPrice(orderParameters.TriggerPrice)} | {tpString}";

                        // The flag set next records that the prompt shown here concerns the stop
                        // loss.
                        Application.Instance.Notifications.ShowConfirmation(GetConfirmationMessageText(), OnConfirmationCallback, Loc.TradingConfirmation);

                        actionWithSLConfirmation = true;
                    }
                    else if (PositionController.IsTpCaptureMouse)
                    {
                        //round price (scaled price)
                        PositionController.CurrentTPPrice = sym.RoundPriceToTickSize(PositionController.CurrentTPPrice);

                        // Same as the stop branch, but with the first Limit type that can close
                        // positions.
                        var orderType = Core.Instance.Connections[position.ConnectionId]?.BusinessObjects?.OrderTypes?
                                .FirstOrDefault(a => a.Behavior == OrderTypeBehavior.Limit && (a.Usage & OrderTypeUsage.CloseOrder) == OrderTypeUsage.CloseOrder);
                        var parameters = myRenderer.ChartControl.CurrentPlaceOrderParameters(orderType);

                        // Take profit sets Price rather than TriggerPrice.
                        orderParameters = new PlaceOrderRequestParameters
                        {
                            Account = position.Account,
                            Symbol = position.Symbol,
                            PositionId = position.Id,
                            Quantity = position.Quantity,
                            Side = side,
                            OrderTypeId = orderType != null ? orderType.Id : null,
                            Price = PositionController.CurrentTPPrice,
                            SendingSource = parameters.SendingSource,
                            TimeInForce = parameters.TimeInForce,
                            ExpirationTime = parameters.ExpirationTime
                        };
                        var confirmationOrder = new LimitOrderType(TimeInForce.Day).GetOrderSettings(orderParameters,
                            new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(orderParameters.Symbol.SymbolType) });

                        orderParameters.AdditionalParameters = (from p in parameters.AdditionalParameters
                                                                where confirmationOrder.All(a => a.Name != p.Name) && p.Name != Loc.OrderConsolidation
                                                                select p).ToArray();

                        Order sl = position.StopLoss;
                        string slString = string.Empty;
                        if (sl != null)
                        {
                            // A trailing stop is described by its offset instead of a trigger
                            // price.
                            bool trailingOrder = sl.OrderType.Behavior == OrderTypeBehavior.TrailingStop;
                            string lblName = trailingOrder ? Loc.OffsetLabel : Loc.SL;
                            string value = trailingOrder
                                ? sym.FormatOffset(sl.TrailOffset, Loc.OffsetFormat)
                                : sym.FormatPrice(sl.TriggerPrice);
                            slString = $"{lblName}: {value}";
                        }

                        // Summary holds the existing SL (or offset) when one exists, then the new
                        // TP price.
                        confirmationLevelInfo = $"{slString} {Loc.TP}: {sym.FormatPrice(PositionController.CurrentTPPrice)}";

                        Application.Instance.Notifications.ShowConfirmation(GetConfirmationMessageText(), OnConfirmationCallback, Loc.TradingConfirmation);

                        actionWithTPConfirmation = true;
                    }
                }
                else
                {
                    // No handle was captured, so default move handling applies.
                    base.ProcessMoveFinish();
                }
            }
            catch
            {
                // Any exception resets state and runs default move handling instead.
                ResetState();
                base.ProcessMoveFinish();
            }

            // Releases controller capture on every path except the error-mode return, which leaves
            // before reaching it.
            PositionController.ProcessMouseUp();
        }

        protected override string GetConfirmationMessageText()
        {
            // Requires a non-null position. The message joins the ID, symbol, level summary and
            // account, then puts the question on a new line.
            return $"{Loc.Position} {position?.Id ?? Loc.NotAvailable} - {position.Symbol} - {confirmationLevelInfo} - {position.Account}{Environment.NewLine}" +
                $"{Loc.WouldYouLikeToSendIt}?";
        }

        internal override NativeCursors Cursor(BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            // Shows the split cursor while a handle is dragged with the button down or hovered
            // with it up, but only if that handle is allowed and the controller is not in error
            // mode.
            if ((PositionController.IsSlCaptureMouse && mouseState.IsDown) || (PositionController.IsSlHovered && !mouseState.IsDown))
            {
                if (AllowSL && (!PositionController.ErrorMode))
                {
                    return NativeCursors.HSplit;
                }
            }
            if ((PositionController.IsTpCaptureMouse && mouseState.IsDown) || (PositionController.IsTpHovered && !mouseState.IsDown))
            {
                if (AllowTP && (!PositionController.ErrorMode))
                {
                    return NativeCursors.HSplit;
                }
            }
            return NativeCursors.None;
        }

        internal override string TooltipText(BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            string tooltip = string.Empty;
            // Hovering the info area gets its own tooltip; anything else falls back to the base
            // tooltip.
            if (orderToolSelection.CurrentHover == ToolSelectionType.Info)
            {
                tooltip = Loc.ViewInfoTooltip;
            }
            else
            {
                tooltip = null;
            }

            if (!string.IsNullOrEmpty(tooltip)) return tooltip;

            return base.TooltipText(e);
        }

        protected override void CloseActionConfirmed()
        {
            // TradeWasModified is true only while the close command executes.
            TradeWasModified = true;
            myRenderer.Chart.CommandProcessor.ExecuteCommand(new ClosePositionChartCommand(position));
            TradeWasModified = false;
        }

        /// <summary>
        /// current order modification confirmed
        /// </summary>
        protected override void ActionModifyConfirmed()
        {
            // While trading is locked, only a message is shown.
            if (ChartUtils.LockTrading)
            {
                ShowLockTradingMessage();
            }
            else
            {
                // Sends the pending SL or TP action through the visual trading handler.
                visualTradingHandler.ChartVisualTrading(actionWithSLType, ChartTradingOperation.ActionButton, null);
            }
        }

        public override bool CheckMinDistanceForStartMoving(int x, int y)
        {
            // Locked trading never starts a move.
            if (ChartUtils.LockTrading) return false;

            if (!ChartUtils.LockTrading)
            {
                // Because AllowModify is false, only a captured SL or TP handle can start a move.
                // The vertical travel must reach MinDistanceForStartMoving; with a threshold of 5,
                // moving from y 100 to 103 would not start a move, but 105 would.
                if ((PositionController.IsHovered && AllowModify) ||
                    ((PositionController.IsSlCaptureMouse && AllowSL) ||
                     (PositionController.IsTpCaptureMouse && AllowTP)))
                {
                    if (Math.Abs(mouseState.DownY - y) < MinDistanceForStartMoving)
                        return false;

                    return true;
                }
            }
            return false;
        }

        public override void Localize()
        {
            base.Localize();
            // All four labels are looked up in the PnL context; the controller is localized too
            // when it exists.
            strGross = BusinessLayer.loc._(Loc.GrossLabel, null, Loc.PnL);
            strNet = BusinessLayer.loc._(Loc.NetLabel, null, Loc.PnL);
            strTicks = BusinessLayer.loc._(Loc.TicksLabel, null, Loc.PnL);
            strPoints = BusinessLayer.loc._(Loc.PointsLabel, null, Loc.PnL);
            tradingObjectController?.Localize();
        }
    }
}
