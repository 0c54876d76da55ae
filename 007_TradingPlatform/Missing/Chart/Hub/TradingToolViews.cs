// Chart centre (h/charta): the trading overlay's views of a bracket (SL/TP) and of a user's trade, which the trading
// tools renderer creates and no file of the repository defines; written from the renderer's calls on the
// TradingToolViewBase contract: a bracket is a line at its price with a plate, a trade a buy/sell marker at its time
// and price.
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A stop-loss or take-profit line: of an order's attached bracket (<c>parentOrder</c>) or of a
    /// position's bracket order (<c>bracketOrder</c>).</summary>
    public class BracketTradingToolView : TradingToolViewBase
    {
        private readonly IOrder parentOrder;
        private readonly IOrder bracketOrder;
        private readonly ChartTradingToolsRenderer renderer;
        private readonly SlTpTradingToolStyle style;
        private int screenY;

        public BracketTradingToolView(IOrder parentOrder, IOrder bracketOrder, TradingPlatform.PresentationLayer.Renderers.LadderView.IGetOrderParameters orderParameters, ChartTradingToolsRenderer renderer, bool isStopLoss, SlTpTradingToolStyle style)
        {
            this.parentOrder = parentOrder;
            this.bracketOrder = bracketOrder;
            this.renderer = renderer;
            this.IsStopLoss = isStopLoss;
            this.style = style;
        }

        public bool IsStopLoss { get; }

        /// <summary>The pending order the bracket is attached to (null for a position's bracket order).</summary>
        public IOrder Order => this.parentOrder;

        /// <summary>The SL/TP order of a position (null for a pending order's bracket).</summary>
        public IOrder BracketOrder => this.bracketOrder;

        /// <summary>The position a bracket order protects (looked up by its position id; null while it isn't there).</summary>
        public Position Position
        {
            get
            {
                if (this.bracketOrder == null || string.IsNullOrEmpty(this.bracketOrder.PositionId))
                    return null;
                if (this.position == null || this.position.Id != this.bracketOrder.PositionId)
                    this.position = System.Linq.Enumerable.FirstOrDefault(Core.Instance.Positions, p => p.Id == this.bracketOrder.PositionId);
                return this.position;
            }
        }

        private Position position;

        public bool isSl => this.IsStopLoss;

        /// <summary>The side of the bracket's order: a position's bracket order's own, else the side that closes the
        /// pending order.</summary>
        public Side Side => this.bracketOrder != null ? this.bracketOrder.Side : this.parentOrder?.Side != Side.Buy ? Side.Buy : Side.Sell;

        public double TotalQuantity => this.bracketOrder != null ? this.bracketOrder.TotalQuantity : this.parentOrder?.TotalQuantity ?? 0;

        public override string ID => ((this.bracketOrder ?? this.parentOrder)?.Id ?? string.Empty) + (this.IsStopLoss ? "_SL" : "_TP");

        /// <summary>A stop's trigger price, a limit's price.</summary>
        public override double Price
        {
            get
            {
                var order = this.bracketOrder ?? this.parentOrder;
                if (order == null)
                    return double.NaN;
                return this.IsStopLoss && !double.IsNaN(order.TriggerPrice) && order.TriggerPrice != 0 ? order.TriggerPrice : order.Price;
            }
        }

        public override bool Collapsed { get; set; }

        public override List<string> DescriptionText() => new List<string> { (this.IsStopLoss ? "SL " : "TP ") + this.Price };

        public override void Updated() => this.FireUpdate();

        public override void CancelMoving() => this.ResetMouse();

        protected override ToolSelectionType GetCurrentSelection(int x, int y) => Math.Abs(y - this.screenY) <= 3 ? ToolSelectionType.Line : ToolSelectionType.None;

        protected override void ResetMouse()
        {
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            if (this.style != null && !this.style.Visible || double.IsNaN(this.Price))
                return;
            this.screenY = (int)ww.PointsConverter.GetScreenY(this.Price);
            var pen = this.IsStopLoss ? sellPen50PercentOpacity : buyPen50PercentOpacity;
            if (pen != null)
                gr.DrawLine(pen, ww.ClientRectangle.Left, this.screenY, ww.ClientRectangle.Right, this.screenY);
        }
    }

    /// <summary>A marker of one of the user's trades: drawn at the trade's bar and price; active while the trade is
    /// inside the loaded history.</summary>
    public class UserTradeTradingToolView : TradingToolViewBase
    {
        private readonly Dictionary<int, List<UserTradeTradingToolView>> groupedMarkers;
        private readonly Dictionary<int, List<UserTradeTradingToolView>> deselectedGroupedMarkers;
        private readonly ChartTradingToolsRenderer renderer;
        private readonly UserTradeTradingToolStyle style;
        private Action showAllTradesAction;

        public UserTradeTradingToolView(Trade trade, Dictionary<int, List<UserTradeTradingToolView>> groupedMarkers, Dictionary<int, List<UserTradeTradingToolView>> deselectedGroupedMarkers, ChartTradingToolsRenderer renderer, UserTradeTradingToolStyle style)
        {
            this.Trade = trade;
            this.groupedMarkers = groupedMarkers;
            this.deselectedGroupedMarkers = deselectedGroupedMarkers;
            this.renderer = renderer;
            this.style = style;
        }

        public Trade Trade { get; }

        /// <summary>Whether the marker was placed on the last draw (its bar is in the window's data).</summary>
        public bool Active { get; private set; }

        public int ScreenX { get; private set; }

        public int ScreenY { get; private set; }

        public Selection SelectionTracker => this.selection;

        public void SetShowAllTradesAction(Action action) => this.showAllTradesAction = action;

        public override string ID => this.Trade?.Id ?? string.Empty;

        public override double Price => this.Trade?.Price ?? double.NaN;

        public override bool Collapsed { get; set; }

        public override List<string> DescriptionText() => this.Trade == null
            ? new List<string>()
            : new List<string> { $"{this.Trade.Side} {this.Trade.Quantity} @ {this.Trade.Price}", this.Trade.DateTime.ToSelectedTimeZone().ToString() };

        public override void Updated() => this.FireUpdate();

        public override void CancelMoving()
        {
        }

        protected override ToolSelectionType GetCurrentSelection(int x, int y)
            => Math.Abs(x - this.ScreenX) <= 5 && Math.Abs(y - this.ScreenY) <= 5 ? ToolSelectionType.Line : ToolSelectionType.None;

        protected override void ResetMouse()
        {
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            this.Active = false;
            if (this.Trade == null || this.style != null && !this.style.Visible)
                return;
            double x = ww.PointsConverter.GetScreenX(this.Trade.DateTime.Ticks);
            if (double.IsNaN(x) || x < ww.ClientRectangle.Left || x > ww.ClientRectangle.Right)
                return;
            this.ScreenX = (int)x;
            this.ScreenY = (int)ww.PointsConverter.GetScreenY(this.Trade.Price);
            this.Active = true;
            var brush = this.Trade.Side == Side.Buy ? buyBrush : sellBrush;
            if (brush == null)
                return;
            var triangle = this.Trade.Side == Side.Buy
                ? new[] { new Point(this.ScreenX, this.ScreenY), new Point(this.ScreenX - 5, this.ScreenY + 8), new Point(this.ScreenX + 5, this.ScreenY + 8) }
                : new[] { new Point(this.ScreenX, this.ScreenY), new Point(this.ScreenX - 5, this.ScreenY - 8), new Point(this.ScreenX + 5, this.ScreenY - 8) };
            gr.FillPolygon(brush, triangle);
        }
    }
}
