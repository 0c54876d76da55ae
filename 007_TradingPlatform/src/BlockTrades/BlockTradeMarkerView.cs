/*
 * Draws one chart marker for a single trade: an icon at the trade price, an optional text billet
 * with quantity and price, and a circle when the trade is the renderer's active selection.
 * UpdateScreenPoints runs first. It matches the trade time to a bar, turns the price into screen
 * coordinates and sets isInRange. Draw paints only when trades are shown and the point is in
 * range, and it records isDrawn, which IsSelectCheck uses for hit testing. Each painted marker
 * also adds itself to a per-bar list in the buy or sell dictionary that the creator passes in and
 * shares between markers.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using g;
using 넎.넎넌;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace BlockTrades
{
    class BlockTradeMarkerView : TradingPlatform.PresentationLayer.Renderers.Chart.TradingToolViewBase
    {
        /// <summary>
        /// The trade being shown; Dispose sets it to null, and ID then falls back to a fixed
        /// string.
        /// </summary>
        public TradingPlatform.BusinessLayer.Trade trade;
        /// <summary>
        /// Set by Draw and cleared when the trade is outside the screen bars, so IsSelectCheck can
        /// only hit markers that were painted in the last pass.
        /// </summary>
        public bool isDrawn;
        /// <summary>
        /// Left edge of the trade's bar plus the bar offset, set in UpdateScreenPoints; Draw
        /// centres the icon half a marker size to the left of it.
        /// </summary>
        public int screenX;
        public int screenY;
        /// <summary>
        /// Position of the selection circle, taken from the bar's value rather than the trade
        /// price; see UpdateScreenPoints.
        /// </summary>
        private int selectionX { get; set; }
        private int selectionY { get; set; }
        /// <summary>
        /// Bar matched to the trade time, or -1 when the trade falls outside the screen data; Draw
        /// registers this marker under this key.
        /// </summary>
        private int barIndex = -1;
        /// <summary>
        /// Supplied by the creator and keyed by bar index; each list holds the markers of one side
        /// that were drawn on that bar.
        /// </summary>
        private Dictionary<int, List<BlockTradeMarkerView>> buyMarkers;
        private Dictionary<int, List<BlockTradeMarkerView>> sellMarkers;
        /// <summary>
        /// Created in OnThemeChanged from the theme's secondary background colour and drawn under
        /// each icon.
        /// </summary>
        private System.Drawing.Brush shadowBrush;
        private readonly TradingPlatform.PresentationLayer.Plugins.ChartTradingTools.ChartTradingToolsDrawableItem markerSettings;
        private bool isInRange;
        private bool collapsed = true;
        /// <summary>
        /// Returns the buy icon string and the divisor applied to TradeMarkerSize for its vertical
        /// offset. Text markers use 2 and icon markers use 15, so with a size of 16 the icon sits
        /// 10 or 3 pixels below screenY (16/2+2 and 16/15+2 in integer maths).
        /// </summary>
        private (string, int) MarkerBuy
        {
            get
            {
                string val; int val2;
                if (markerSettings.MarkerType == MarkerType.Text) { val = qf.냴냾(); val2 = 2; }
                else { val = qf.냬낒(); val2 = 15; }
                return (val, val2);
            }
        }

        /// <summary>
        /// Works like MarkerBuy for sells, but Draw subtracts the offset: with a size of 16, text
        /// sits 5 pixels above screenY (16/3) and an icon 8 pixels above (16/2).
        /// </summary>
        private (string, int) MarkerSell
        {
            get
            {
                string val; int val2;
                if (markerSettings.MarkerType == MarkerType.Text) { val = qf.냴낖(); val2 = 3; }
                else { val = qf.냴넃(); val2 = 2; }
                return (val, val2);
            }
        }

        public override void Updated()
        {
        }

        public override void CancelMoving()
        {
        }

        public override bool Collapsed { 
            get {
                return collapsed;
            } set {
                collapsed = value;
            }
        }

        public override bool AllowTrackCursor
        {
            get
            {
                return true;
            }
        }

        public event System.Action Clicked;
        public event System.Action DoubleClicked;

        /// <summary>
        /// Falls back to a constant once trade is null, so the ID stays non-null after Dispose.
        /// </summary>
        public override string ID => trade?.Id ?? qf.냴냔();

        public override double Price => trade.Price;

        public override List<string> DescriptionText()
        {
            // The billet reads the quantity, formatted in lots when the application shows this
            // symbol type in lots, then a separator, then the price rounded to the symbol's tick
            // size.
            string text = $"{trade.Symbol.FormatQuantity(trade.Quantity, Application.Instance.NeedDisplayQuantityInLots(trade.Symbol.SymbolType))}{qf.낣냍()}{trade.Symbol.RoundPriceToTickSize(trade.Price)}";

            return new List<string>() { text };
        }

        public override void Dispose()
        {
            trade = null;
            buyMarkers = null;
            sellMarkers = null;
            base.Dispose();
        }

        public BlockTradeMarkerView(TradingPlatform.BusinessLayer.Trade trade, Dictionary<int, List<BlockTradeMarkerView>> buyMarkers, Dictionary<int, List<BlockTradeMarkerView>> sellMarkers, ChartTradingToolsRenderer renderer, TradingPlatform.PresentationLayer.Plugins.ChartTradingTools.ChartTradingToolsDrawableItem markerSettings)
        {
            this.trade = trade;
            this.markerSettings = markerSettings;
            this.buyMarkers = buyMarkers;
            this.sellMarkers = sellMarkers;
            myRenderer = renderer;

            // Billets start collapsed when the renderer hides them.
            Collapsed = !myRenderer.ShowTradeBillets;

            // The single anchor point holds the trade time in ticks and the trade price;
            // UpdateScreenPoints compares these ticks against the screen bar times.
            dataCacheTool.Points[0][0] = trade.DateTime.Ticks;
            dataCacheTool.Points[0][1] = trade.Price;

            // Creates shadowBrush, which Draw needs before the first paint.
            OnThemeChanged();
        }

        public override void Draw(System.Drawing.Graphics gr, ChartWindow window, ChartRendererDrawingAdvancedParams param)
        {
            ChartToolRendererDrawingType drawingType = ChartToolRendererDrawingType.Foreground;
            // When no drawing type is tagged, the pass counts as foreground.
            if (param.Tag.ContainsKey(ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType))
                drawingType = (ChartToolRendererDrawingType)param.Tag[ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType];

            // In the main window the marker paints only in the pass that matches its IsBackground
            // setting; in other windows it paints in every pass.
            if (window.IsMainWindow)
            {
                if (markerSettings.IsBackground && drawingType == ChartToolRendererDrawingType.Foreground)
                    return;
                if (!markerSettings.IsBackground && drawingType == ChartToolRendererDrawingType.Background)
                    return;
            }

            if (!myRenderer.ShowTrades || !isInRange)
            {
                isDrawn = false;
                return;
            }
            else
            {
                isDrawn = true;
            }

            bool isBuy = trade.Side == TradingPlatform.BusinessLayer.Side.Buy;
            Dictionary<int, List<BlockTradeMarkerView>> markers = isBuy ? buyMarkers : sellMarkers;
            // Registers this marker once in the list for its bar; when the bar has no list a new
            // one is created, and the write-back below stores it.
            if (markers.TryGetValue(barIndex, out List<BlockTradeMarkerView> barMarkers))
            {
                if (!barMarkers.Contains(this))
                    barMarkers.Add(this);
            }
            else
            {
                barMarkers = new List<BlockTradeMarkerView> { this };
            }
            markers[barIndex] = barMarkers;

            // Example: screenX 100 and TradeMarkerSize 16 give markerX 92.
            int markerX = screenX - markerSettings.TradeMarkerSize / 2;
            if (markerSettings.ShowTradeBillets)
            {
                var billetText = DescriptionText()[0];
                var billetSize = gr.MeasureString(billetText, markerSettings.TradeBilletFont);
                Color billetTextColor; System.Drawing.Brush billetBackBrush;
                Rectangle billetRect;
                if (isBuy)
                {
                    // Buy billets sit one marker size below the price. With markerX 92 and text 50
                    // pixels wide, the rectangle is 60 wide and starts at 92 - (60 - 5) / 2 = 65.
                    billetRect = new Rectangle(markerX, screenY + markerSettings.TradeMarkerSize, (int)billetSize.Width + 10, (int)billetSize.Height + 5);
                    billetRect.X -= (billetRect.Width - 5) / 2;
                    billetTextColor = markerSettings.BuyBilletTextColor;
                    billetBackBrush = markerSettings.BuyBilletBackBrush;
                }
                else
                {
                    // Sell billets sit above the price, clear of it by the marker size plus 6
                    // pixels. The same 60-wide rectangle starts at 92 - (60 - 10) / 2 = 67.
                    billetRect = new Rectangle(markerX, screenY - (int)billetSize.Height - (markerSettings.TradeMarkerSize + 6), (int)billetSize.Width + 10, (int)billetSize.Height + 5);
                    billetRect.X -= (billetRect.Width - 10) / 2;
                    billetTextColor = markerSettings.SellBilletTextColor;
                    billetBackBrush = markerSettings.SellBilletBackBrush;
                }

                난.난낸.낿(gr, billetRect, 3, billetText, billetBackBrush, billetTextColor, null, false, Utils.StringFormatCenterCenter, markerSettings.TradeBilletFont, false, false, TradingPlatform.BusinessLayer.TransparencyType.Dim25);
            }
            if (!string.IsNullOrEmpty(param.EvnorixChart.EvnorixChartTradingToolsRenderer.ActiveSelectionTrade))
            {
                if (trade.Id == param.EvnorixChart.EvnorixChartTradingToolsRenderer.ActiveSelectionTrade)
                {
                    // A 38-pixel circle whose top-left corner is 13 pixels up and left of
                    // selectionX, selectionY.
                    Rectangle r = new Rectangle(selectionX - 13, selectionY - 13, 38, 38);
                    gr.DrawEllipse(new System.Drawing.Pen(Application.Instance.Themes.SelectedTheme.AccentColor), r);
                }
            }
            if (isBuy)
            {
                var (buyIcon, buyIconSizeDivider) = MarkerBuy;

                // The shadow copy is drawn first at the same point, so the coloured icon is
                // painted over it.
                gr.DrawString(buyIcon, markerSettings.TradeMarkerIconFont, shadowBrush, markerX, screenY + markerSettings.TradeMarkerSize / buyIconSizeDivider + 2, Utils.StringFormatCenterCenter);

                gr.DrawString(buyIcon, markerSettings.TradeMarkerIconFont, markerSettings.BuyBilletTextBrush, markerX, screenY + markerSettings.TradeMarkerSize / buyIconSizeDivider + 2, Utils.StringFormatCenterCenter);
            }
            else
            {
                var (sellIcon, sellIconSizeDivider) = MarkerSell;

                gr.DrawString(sellIcon, markerSettings.TradeMarkerIconFont, shadowBrush, markerX, screenY - markerSettings.TradeMarkerSize / sellIconSizeDivider, Utils.StringFormatCenterCenter);

                gr.DrawString(sellIcon, markerSettings.TradeMarkerIconFont, markerSettings.SellBilletTextBrush, markerX, screenY - markerSettings.TradeMarkerSize / sellIconSizeDivider, Utils.StringFormatCenterCenter);
            }
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            // A new brush is made on each theme change, so the shadow follows the current theme.
            shadowBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
        }

        public override void UpdateScreenPoints(ChartWindow window, ChartCashItemSeries cashItemSeries = null)
        {
            // An empty series, or a trade time before the first or after the last screen bar,
            // counts as out of range: the bar index resets and the marker is neither drawn nor
            // hit.
            if (cashItemSeries.ChartScreenData.Count == 0 || dataCacheTool.Points[0][0] < cashItemSeries.ChartScreenData[0].Time || dataCacheTool.Points[0][0] > cashItemSeries.ChartScreenData[cashItemSeries.ChartScreenData.Count - 1].Time)
            {
                barIndex = -1;
                isInRange = isDrawn = false;
                return;
            }

            // When no bar matches exactly, the index is -1, and isInRange and the coordinates keep
            // their previous values.
            barIndex = (int)cashItemSeries.FindIntervalExactly((long)dataCacheTool.Points[0][0]);
            if (barIndex != -1)
            {
                double val = double.MaxValue;
                bool isBuy = trade.Side == TradingPlatform.BusinessLayer.Side.Buy;
                if (isBuy)
                {
                    // Buys read value index 2 of the bar and sells read index 1; this value places
                    // the selection circle, not the icon.
                    val = cashItemSeries.GetValue(barIndex, 2);
                }
                else
                {
                    val = cashItemSeries.GetValue(barIndex, 1);
                }
                long date = 0, date1 = 0;
                cashItemSeries.GetTime(barIndex, ref date, ref date1);
                // Price scaling follows the series data type only in the main window with settings
                // present; otherwise the price is treated as absolute. For relative and log types
                // the trade price goes through the matching converter first. Any other type leaves
                // screenY unchanged.
                ChartCashItemSeriesDataType num = (ChartCashItemSeriesDataType)((!window.IsMainWindow || cashItemSeries.settings == null) ? ChartCashItemSeriesDataType.Absolute : cashItemSeries.settings.DataType);
                switch (num)
                {
                    case ChartCashItemSeriesDataType.Absolute:
                        screenY = (int)window.PointsConverter.GetScreenY(trade.Price);
                        break;
                    case ChartCashItemSeriesDataType.Relative:
                        screenY = (int)window.PointsConverter.GetScreenY(cashItemSeries.settings.relativeDataConverter.Calculate(trade.Price));
                        break;
                    case ChartCashItemSeriesDataType.Log:
                        screenY = (int)window.PointsConverter.GetScreenY(cashItemSeries.settings.logDataConverter.Calculate(trade.Price));
                        break;
                }

                int barWidth, barOffset;
                ChartMainPriceRenderer.ProcessBarWidth(window, out barWidth, out barOffset, false);

                // The marker is anchored to the bar's start time from GetTime, not to the exact
                // trade time, so all trades in one bar share one X.
                screenX = (int)window.PointsConverter.GetScreenX(date) + barOffset;
                // Example: screenX 100, bar width 8 and offset 2 give 100 + 4 + 2 = 106, then 99
                // after the shift of 7 below.
                selectionX = screenX + barWidth / 2 + barOffset;

                selectionY = (int)window.PointsConverter.GetScreenY(val);
                if (isBuy)
                {
                    // Buys move the circle 10 pixels down and sells move it 10 pixels up, then
                    // both shift 7 pixels up and left.
                    selectionY += 10;
                }
                else
                {
                    selectionY -= 10;
                }

                selectionX -= 7;
                selectionY -= 7;

                isInRange = true;
            }
        }

        /// <summary>
        /// The hit area is a marker-size square to the left of screenX, below screenY for buys and
        /// above it for sells; a hit counts only while isDrawn is true.
        /// </summary>
        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            Rectangle rc;
            int size = markerSettings.TradeMarkerSize;
            if (trade.Side == TradingPlatform.BusinessLayer.Side.Buy)
            {
                rc = new Rectangle(screenX - size, screenY, size, size);
            }
            else
            {
                rc = new Rectangle(screenX - size, screenY - size, size, size);
            }

            return isDrawn && rc.Contains(x, y);
        }

        protected override ToolSelectionType GetCurrentSelection(int x, int y)
        {
            return ToolSelectionType.None;
        }

        /// <summary>
        /// Returning false keeps the marker from being dragged.
        /// </summary>
        public override bool CheckMinDistanceForStartMoving(int x, int y)
        {
            return false;
        }

        protected override void ResetMouse()
        {
        }

        public override void ProcessClick()
        {
            try
            {
                // Any exception from a Clicked subscriber is caught and dropped here.
                Clicked?.InvokeSafely();
            }
            catch
            {

            }
        }

        public override bool AllowProcessDoubleClick(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            try
            {
                // Double clicks raise DoubleClicked, and the base class still decides the return
                // value.
                DoubleClicked?.InvokeSafely();
            }
            catch
            {

            }
            return base.AllowProcessDoubleClick(e);
        }
    }
}
