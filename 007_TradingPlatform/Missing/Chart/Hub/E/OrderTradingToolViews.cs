// Chart centre (h/chartE): the trading overlay's views of a working order and of an open position, which the trading
// tools renderer creates (with the order/position, the order-parameters provider, itself and the styles) and no
// in-build file defines (the repository's obfuscated order tool of src/_ stands on controllers it lacks); written
// from the renderer's calls on the TradingToolViewBase contract, like the bracket view beside them: a line at the
// order's (trigger) price or the position's open price, coloured by side.
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A working order's line (a stop at its trigger price, others at their price).</summary>
    public class OrderTradingToolView : TradingToolViewBase, ITradingToolVisualGroupingSupport
    {
        protected readonly SlTpTradingToolStyle style;
        protected readonly BracketsTradingToolStyle bracketsStyle;
        protected readonly IGetOrderParameters orderParametersProvider;
        protected int screenY = int.MinValue;

        public OrderTradingToolView(ITradingObject item, IGetOrderParameters getOrderParameters, ChartTradingToolsRenderer renderer, SlTpTradingToolStyle style, BracketsTradingToolStyle bracketsToolStyle)
        {
            this.Order = item as IOrder;
            this.orderParametersProvider = getOrderParameters;
            this.myRenderer = renderer;
            this.style = style;
            this.bracketsStyle = bracketsToolStyle;
        }

        public IOrder Order { get; }

        public override string ID => this.Order?.Id ?? string.Empty;

        public override double Price
        {
            get
            {
                var order = this.Order;
                if (order == null)
                    return double.NaN;
                var behavior = order.OrderType?.Behavior;
                return behavior == OrderTypeBehavior.Stop || behavior == OrderTypeBehavior.TrailingStop || behavior == OrderTypeBehavior.StopLimit ? order.TriggerPrice : order.Price;
            }
        }

        protected virtual Side Side => this.Order?.Side ?? Side.Buy;

        public override bool Collapsed { get; set; }

        public override List<string> DescriptionText()
        {
            var order = this.Order;
            if (order == null)
                return new List<string>();
            return new List<string> { order.Symbol?.FormatQuantity(order.RemainingQuantity) ?? order.RemainingQuantity.ToString(), order.Symbol?.FormatPrice(this.Price) ?? this.Price.ToString(), order.OrderType?.Abbreviation };
        }

        public override void Updated() => this.FireUpdate();

        public override void CancelMoving() => this.ResetMouse();

        protected override ToolSelectionType GetCurrentSelection(int x, int y) => this.screenY != int.MinValue && Math.Abs(y - this.screenY) <= 3 ? ToolSelectionType.Line : ToolSelectionType.None;

        protected override void ResetMouse()
        {
        }

        /// <summary>Lays the tools of the order's group out again after one of them moved: each is redrawn at its own
        /// price on the next paint.</summary>
        public void ShiftAllTools()
        {
            this.screenY = int.MinValue;
            this.FireUpdate();
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            double price = this.Price;
            if (double.IsNaN(price))
                return;
            this.screenY = (int)ww.PointsConverter.GetScreenY(price);
            this.maxX = ww.ClientRectangle.Right;
            var pen = this.PriceLinePen;
            if (pen != null)
                gr.DrawLine(pen, ww.ClientRectangle.Left, this.ShiftedYCoord ?? this.screenY, ww.ClientRectangle.Right, this.ShiftedYCoord ?? this.screenY);
        }

        // the overlay's grouping of tools at near prices: a grouped tool is drawn at its shifted coordinate
        private int maxX;

        public int? ShiftedYCoord { get; set; }

        public int OriginalYCoord => this.screenY;

        public double OriginalPrice => this.Price;

        public bool DrawPointer { get; set; } = true;

        public int MaxX => this.maxX;

        public int Heigth => BUTTON_SIZE;

        public Pen PriceLinePen => this.Side == Side.Buy ? (this.HighlightRequired ? buyPen : buyPen50PercentOpacity) : (this.HighlightRequired ? sellPen : sellPen50PercentOpacity);

        public bool TradeWasModified { get; set; }

        public bool CollapsedByGroup { get; set; }

        public bool InGroup { get; set; }
    }

    /// <summary>An open position's line at its open price.</summary>
    public class PositionTradingToolView : OrderTradingToolView
    {
        public PositionTradingToolView(Position position, IGetOrderParameters getOrderParameters, ChartTradingToolsRenderer renderer, SlTpTradingToolStyle style, BracketsTradingToolStyle bracketsToolStyle)
            : base(position, getOrderParameters, renderer, style, bracketsToolStyle)
        {
            this.Position = position;
        }

        public Position Position { get; }

        public override string ID => this.Position?.Id ?? string.Empty;

        public override double Price => this.Position?.OpenPrice ?? double.NaN;

        protected override Side Side => this.Position?.Side ?? Side.Buy;

        public override List<string> DescriptionText()
        {
            var position = this.Position;
            if (position == null)
                return new List<string>();
            return new List<string> { position.Symbol?.FormatQuantity(position.Quantity) ?? position.Quantity.ToString(), position.Symbol?.FormatPrice(position.OpenPrice) ?? position.OpenPrice.ToString() };
        }
    }
}
