// Chart centre (h/chartE): the trading overlay's view of an open position, which the trading tools renderer creates
// (with the position, the order-parameters provider, itself and the styles) and no in-build file defines (the
// repository's position controller PositionTradingControl stands on an absent position style 냣널 and the view over it
// is absent); written from the renderer's calls on the TradingToolViewBase contract: a line at the position's open
// price, coloured by side. (The order view that stood here is the repository's 넎.넎낹, joined in
// Missing/ChartTrading, h/charttrading.)
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>An open position's line at its open price.</summary>
    public class PositionTradingToolView : TradingToolViewBase, ITradingToolVisualGroupingSupport
    {
        protected readonly SlTpTradingToolStyle style;
        protected readonly BracketsTradingToolStyle bracketsStyle;
        protected readonly IGetOrderParameters orderParametersProvider;
        protected int screenY = int.MinValue;
        private int maxX;

        public PositionTradingToolView(Position position, IGetOrderParameters getOrderParameters, ChartTradingToolsRenderer renderer, SlTpTradingToolStyle style, BracketsTradingToolStyle bracketsToolStyle)
        {
            this.Position = position;
            this.orderParametersProvider = getOrderParameters;
            this.myRenderer = renderer;
            this.style = style;
            this.bracketsStyle = bracketsToolStyle;
        }

        public Position Position { get; }

        public override string ID => this.Position?.Id ?? string.Empty;

        public override double Price => this.Position?.OpenPrice ?? double.NaN;

        protected virtual Side Side => this.Position?.Side ?? Side.Buy;

        public override bool Collapsed { get; set; }

        public override List<string> DescriptionText()
        {
            var position = this.Position;
            if (position == null)
                return new List<string>();
            return new List<string> { position.Symbol?.FormatQuantity(position.Quantity) ?? position.Quantity.ToString(), position.Symbol?.FormatPrice(position.OpenPrice) ?? position.OpenPrice.ToString() };
        }

        public override void Updated() => this.FireUpdate();

        public override void CancelMoving() => this.ResetMouse();

        protected override ToolSelectionType GetCurrentSelection(int x, int y) => this.screenY != int.MinValue && Math.Abs(y - this.screenY) <= 3 ? ToolSelectionType.Line : ToolSelectionType.None;

        protected override void ResetMouse()
        {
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
}
