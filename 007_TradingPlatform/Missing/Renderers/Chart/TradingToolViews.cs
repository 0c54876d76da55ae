// Chart centre: the trading overlay's view of a user's trade, which the trading tools renderer creates and
// no file of the repository defines; written from the renderer's calls on the TradingToolViewBase contract: a buy/sell
// marker at its time and price. (The bracket view that stood here is the repository's OrderTools.SlTpTradingTool,
// joined in Missing/ChartTrading.)
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A marker of one of the user's trades: drawn at the trade's bar and price; active while the trade is
    /// inside the loaded history.</summary>
    public class UserTradeTradingToolView : TradingToolViewBase
    {
        private readonly Dictionary<int, List<UserTradeTradingToolView>> groupedMarkers;
        private readonly Dictionary<int, List<UserTradeTradingToolView>> deselectedGroupedMarkers;
        private readonly ChartTradingToolsRenderer renderer;
        private readonly UserTradeTradingToolStyle style;
        private Action showAllTradesAction;

        internal UserTradeTradingToolView(Trade trade, Dictionary<int, List<UserTradeTradingToolView>> groupedMarkers, Dictionary<int, List<UserTradeTradingToolView>> deselectedGroupedMarkers, ChartTradingToolsRenderer renderer, UserTradeTradingToolStyle style)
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
