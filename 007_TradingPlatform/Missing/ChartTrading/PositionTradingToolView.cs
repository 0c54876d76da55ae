// Chart trading overlay (h/position): the view of an open position (냤.냤날 in the order tool's calls), absent from
// the repository; written from its callers: the trading-tools renderer creates it with the position, the order
// parameters provider, itself and the position style (냣널 = the P&L plate style), reads Position/ID/Price, and the
// order tool 넎낹 it derives from leaves it the position hooks (type tests, AllowClose…, CancelOrder, SlTpComparePrice).
// The plate is the repository's PositionTradingControl: quantity, P/L, open price, close glyph, SL/TP previews.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Positions;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal class PositionTradingToolView : 넎.넎낹
    {
        private readonly Position position;
        private readonly 냣널 positionStyle;

        public PositionTradingToolView(Position position, IGetOrderParameters getOrderParameters, ChartTradingToolsRenderer renderer, 냣널 style, BracketsTradingToolStyle bracketsToolStyle)
            : base(position, getOrderParameters, renderer, style, bracketsToolStyle)
        {
            this.position = position;
            this.positionStyle = style;
            tradingObjectController = new PositionTradingControl(position, renderer, style, bracketsToolStyle);
            tradingObjectController.OnClose += OnCloseRequested;
            movingType = MovingType.OnlyY;
            Updated();
        }

        public Position Position => position;

        public override string ID => position.Id;

        public override double Price => position.OpenPrice;

        public override bool Visible => myRenderer is { ShowPositions: true };

        protected override bool AlreadyHasTP => position.TakeProfit != null;

        protected override bool AlreadyHasSL => position.StopLoss != null;

        // a position's SL/TP stand on the side of the price it would close at now
        public override double SlTpComparePrice => position.CurrentPrice;

        public override void Updated()
        {
            tradingObjectController.IsBuy = position.Side == Side.Buy;
            dataCacheTool.Points[0][0] = position.OpenTime.Ticks;
            dataCacheTool.Points[0][1] = Price;
        }

        /// <summary>The plate's texts: the quantity (negative when short), the P/L as the renderer's P/L type asks
        /// (net before gross for plain currency; ticks or points after it), the open price.</summary>
        public override List<string> DescriptionText()
        {
            var type = myRenderer?.PnLType ?? ChartTradingToolsRendererPnlType.Currency;
            bool ticks = type is ChartTradingToolsRendererPnlType.Ticks or ChartTradingToolsRendererPnlType.TicksAndCurrency or ChartTradingToolsRendererPnlType.TicksAndCurrencyGross or ChartTradingToolsRendererPnlType.TicksAndCurrencyNet;
            bool net = type is ChartTradingToolsRendererPnlType.Currency or ChartTradingToolsRendererPnlType.TicksAndCurrency or ChartTradingToolsRendererPnlType.CurrencyNet or ChartTradingToolsRendererPnlType.TicksAndCurrencyNet;
            bool gross = type is ChartTradingToolsRendererPnlType.Currency or ChartTradingToolsRendererPnlType.TicksAndCurrency or ChartTradingToolsRendererPnlType.CurrencyGross or ChartTradingToolsRendererPnlType.TicksAndCurrencyGross;
            var pnl = net && position.NetPnL != null ? position.NetPnL : gross ? position.GrossPnL : null;
            var text = new StringBuilder();
            if (pnl != null)
                text.Append(pnl.Format()).Append(ticks ? "  " : string.Empty);
            if (ticks)
                text.Append(position.GrossPnLTicks).Append(g.qf.냎너());
            else if (type == ChartTradingToolsRendererPnlType.Points)
                text.Append(position.Symbol.GetFormattedPoints(position.Side, position.CurrentPrice, position.OpenPrice)).Append(g.qf.낟냱());
            return new List<string>
            {
                position.Symbol.FormatQuantity(position.Side == Side.Buy ? position.Quantity : -position.Quantity, Application.Instance.NeedDisplayQuantityInLots(position.Symbol.SymbolType)),
                text.ToString(),
                position.Symbol.FormatPrice(position.OpenPrice)
            };
        }

        // coloured by profit or loss where the style asks (zero counts as a loss, as the plate does)
        public override SolidBrush GetPriceScaleMarkerBrush() => positionStyle.ColoringScheme == ColoringScheme.Side ? base.GetPriceScaleMarkerBrush()
            : position.GrossPnL?.Value > 0 ? positionStyle.ProfitPriceScaleMarkerBrush : positionStyle.LossPriceScaleMarkerBrush;

        public override SolidBrush GetPriceScaleMarkerFontBrush() => positionStyle.ColoringScheme == ColoringScheme.Side ? base.GetPriceScaleMarkerFontBrush()
            : position.GrossPnL?.Value > 0 ? positionStyle.ProfitPriceScaleMarkerFontBrush : positionStyle.LossPriceScaleMarkerFontBrush;

        // the close confirmation's text is hidden: a marker
        private static string CloseConfirmation => "{PositionTradingToolView.CloseConfirmation}";

        /// <summary>The plate's close glyph: after a confirmation the position is closed for its full quantity through
        /// the core.</summary>
        protected override void CancelOrder()
        {
            var source = myRenderer.Chart.SendingSource;
            Application.Instance.Notifications.ShowConfirmation(CloseConfirmation, answer =>
            {
                if (answer == MessageBoxResult.Yes)
                    Task.Run(() => Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = position, CloseQuantity = position.Quantity, SendingSource = source }));
            }, g.qf.낤냎());
        }

        /// <summary>A stop-loss or take-profit dragged out of the plate: a closing stop (SL) or limit (TP) order of the
        /// position's quantity at the price let go, placed after the confirmation; an invalid level, or a connection without
        /// such a closing order type, sends nothing.</summary>
        public override void ProcessMoveFinish()
        {
            var controller = tradingObjectController;
            try
            {
                reset = ResetModification;
                cancel = CancelModification;
                bool sl = controller.IsSlCaptureMouse;
                // an order type of the connection that may close a position
                var behavior = sl ? OrderTypeBehavior.Stop : OrderTypeBehavior.Limit;
                var orderType = position.Connection?.BusinessObjects.OrderTypes.FirstOrDefault(t => t.Behavior == behavior && t.Usage.HasFlag(OrderTypeUsage.CloseOrder));
                if (controller.ErrorMode || !sl && !controller.IsTpCaptureMouse || orderType == null)
                {
                    ResetModification();
                    return;
                }

                var symbol = position.Symbol;
                double price = symbol.RoundPriceToTickSize(sl ? controller.CurrentSLPrice : controller.CurrentTPPrice);
                var current = orderParametersProvider?.CurrentPlaceOrderParameters(orderType);
                orderParameters = new PlaceOrderRequestParameters
                {
                    Account = position.Account,
                    Symbol = symbol,
                    PositionId = position.Id,
                    Quantity = position.Quantity,
                    Side = position.Side == Side.Buy ? Side.Sell : Side.Buy,
                    OrderTypeId = orderType.Id,
                    Price = sl ? double.NaN : price,
                    TriggerPrice = sl ? price : double.NaN,
                    TimeInForce = current?.TimeInForce ?? TimeInForce.GTC,
                    SendingSource = myRenderer.Chart.SendingSource
                };
                if (sl)
                    slPriceChanged = true;
                else
                    tpPriceChanged = true;
                Application.Instance.Notifications.ShowConfirmation(GetConfirmationMessageText(), OnConfirmationCallback, g.qf.낤냎());
            }
            catch
            {
                ResetModification();
            }
            finally
            {
                controller.ProcessMouseUp();
            }
        }
    }
}
