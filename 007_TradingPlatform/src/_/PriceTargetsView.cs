/*
 * Works out a price-targets reading from three horizontal lines: upper, middle (the entry) and
 * lower, which run from the middle line's start X to its end X. Setup through 낿(ChartWindow, ...)
 * stores the window and drawing parameters that every later call reads, and 낿() reports whether
 * setup has happened. 낿(Coordinates) then turns the line heights back into prices and scans the
 * bars between the line ends for the entry and for the first touch of the upper or lower price. It
 * updates UpArea and DownArea from that scan and rebuilds the three label strings. Coordinates is
 * a plain holder for the line points.
 */
using g;
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Xml.Serialization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart;



namespace 너
{
    partial class PriceTargetsView
    {
        private const string RiskRewardTitle = "Risk/Reward";

        private const string RiskRewardShortTitle = "R/R";

        private const string TakeProfitTitle = "TP";

        private const string StopLossTitle = "SL";

        /// <summary>
        /// Supplies the mode, risk, balance, volume and label settings, and is set once in the
        /// constructor.
        /// </summary>
        private PriceTargetsDataCacheTool tool = null;

        private Coordinates lines = null;

        private ChartWindow chartWindow = null;

        private ChartRendererDrawingAdvancedParams drawingParams = null;

        /// <summary>
        /// Text for the upper line, rebuilt by UpdateLabels; 낒낣넋 holds the middle line text and 낒낣냍
        /// the lower line text.
        /// </summary>
        public string 낒낣냳;

        public string 낒낣넋;

        public string 낒낣냍;

        private 너냛 upArea = null;

        private 너냛 downArea = null;

        public 너냛 UpArea
        {
            get
            {
                return upArea;
            }
            private set
            {
                upArea = value;
            }
        }

        public 너냛 DownArea
        {
            get
            {
                return downArea;
            }
            private set
            {
                downArea = value;
            }
        }

        /// <summary>
        /// The window and drawing parameters stay null until 낿(ChartWindow, ...) is called.
        /// </summary>
        public PriceTargetsView(PriceTargetsDataCacheTool priceTargetsTool)
        {
            UpArea = new 너냛();
            DownArea = new 너냛();
            lines = new Coordinates();
            tool = priceTargetsTool;
        }

        /// <summary>
        /// Reads chartWindow and drawingParams, so setup must run first.
        /// </summary>
        internal void 낿(Coordinates targetLines)
        {
            // Both areas first receive spans from the line positions: UpArea from the upper line
            // start to the middle line end, and DownArea from the middle line start to the middle
            // end X at the lower line's Y.
            UpArea.낿(targetLines.UpperLineStart, targetLines.MiddleLineEnd);
            DownArea.낿(targetLines.MiddleLineStart, new PointF(targetLines.MiddleLineEnd.X, targetLines.LowerLineStart.Y));
            // Bar indexes under the middle line's two ends, each rounded to the nearest bar.
            int startBar = (int)Math.Round(chartWindow.PointsConverter.GetBarIndexByScreenX(targetLines.MiddleLineStart.X));
            int endBar = (int)Math.Round(chartWindow.PointsConverter.GetBarIndexByScreenX(targetLines.MiddleLineEnd.X));
            double lastPrice = 0.0;
            // When the right end lies past the last bar, the scan stops at the last bar and
            // lastPrice comes from the symbol's Last value instead of from the series.
            if (endBar > drawingParams.MainPriceRenderer.Series.Count - 1)
            {
                endBar = drawingParams.MainPriceRenderer.Series.Count - 1;
                lastPrice = drawingParams.Symbol.Last;
            }
            else
            {
                lastPrice = RevertPrice(drawingParams.MainPriceRenderer.Series.GetValue(endBar, 3));
            }

            // Line Y positions are converted to data values and then reverted to tick-rounded
            // prices.
            double entryPrice = RevertPrice(chartWindow.PointsConverter.GetDataY(targetLines.MiddleLineStart.Y));
            double upperPrice = RevertPrice(chartWindow.PointsConverter.GetDataY(targetLines.UpperLineStart.Y));
            double lowerPrice = RevertPrice(chartWindow.PointsConverter.GetDataY(targetLines.LowerLineStart.Y));
            int entryBar = -1;
            int upperHitBar = -1;
            int lowerHitBar = -1;
            for (int bar = startBar; bar <= endBar; bar++)
            {
                double high = RevertPrice(drawingParams.MainPriceRenderer.Series.GetValue(bar, 1));
                double low = RevertPrice(drawingParams.MainPriceRenderer.Series.GetValue(bar, 2));
                // The entry is the first bar whose low..high range contains the entry price. E.g.
                // with entry 100, a bar with high 98 and low 96 is skipped, and a bar with high
                // 102 and low 99 becomes the entry.
                if (entryBar == -1 && high >= entryPrice && low <= entryPrice)
                {
                    entryBar = bar;
                }

                if (entryBar != -1)
                {
                    // From the entry bar on, the upper price is tested before the lower one, so a
                    // bar that reaches both counts as an upper hit; the scan ends at the first
                    // hit.
                    if (high >= upperPrice)
                    {
                        upperHitBar = bar;
                        break;
                    }

                    if (low <= lowerPrice)
                    {
                        lowerHitBar = bar;
                        break;
                    }
                }
            }

            // With no entry, or with an entry but no hit, the areas keep only the spans set at the
            // top.
            if (entryBar != -1)
            {
                int entryX = GetBarCenterX(entryBar);
                if (upperHitBar != -1)
                {
                    int upperHitX = GetBarCenterX(upperHitBar);
                    UpArea.낿(entryX, upperHitX);
                    UpArea.낒(new PointF(entryX, targetLines.MiddleLineStart.Y), new PointF(upperHitX, targetLines.UpperLineStart.Y));
                }
                else if (lowerHitBar != -1)
                {
                    int lowerHitX = GetBarCenterX(lowerHitBar);
                    DownArea.낿(entryX, lowerHitX);
                    DownArea.낒(new PointF(entryX, targetLines.MiddleLineStart.Y), new PointF(lowerHitX, targetLines.LowerLineStart.Y));
                }
            }

            // The labels receive the tick-rounded prices, and lastPrice acts as the exit when
            // neither area's 낿() is true.
            UpdateLabels(lowerPrice, entryPrice, upperPrice, lastPrice);
        }

        /// <summary>
        /// Undoes the main series' Relative or Log transform, leaves Absolute values unchanged, and
        /// in every case rounds the result to the tick size.
        /// </summary>
        private double RevertPrice(double value)
        {
            double result = value;
            switch (drawingParams.MainPriceRenderer.cashSettings.DataType)
            {
            case ChartCashItemSeriesDataType.Relative:
                result = drawingParams.MainPriceRenderer.cashSettings.relativeDataConverter.Revert(value);
                break;
            case ChartCashItemSeriesDataType.Log:
                result = drawingParams.MainPriceRenderer.cashSettings.logDataConverter.Revert(value);
                break;
            case ChartCashItemSeriesDataType.Absolute:
                result = value;
                break;
            }

            return drawingParams.Symbol.RoundPriceToTickSize(result, double.NaN);
        }

        private void UpdateLabels(double lowerPrice, double entryPrice, double upperPrice, double lastPrice)
        {
            string upperTitle = string.Empty;
            string lowerTitle = string.Empty;
            string priceChange = string.Empty;
            string upperAmount = string.Empty;
            string lowerAmount = string.Empty;
            double riskReward = 0.0;
            double quantity = 0.0;
            double tickValue = 0.0;
            // The balance comes from the account when UseAccountBalance is set, and from
            // CustomBalance otherwise.
            double balance = ((!tool.UseAccountBalance) ? tool.CustomBalance : drawingParams.Account.Balance);
            // Any unit other than Money treats Risk as a percentage, e.g. Risk 2 with a balance of
            // 10000 gives 200.
            double riskAmount = ((tool.RiskUnit != PriceTargetsDataCacheTool.RiskUnitValue.Money) ? (tool.Risk / 100.0 * balance) : tool.Risk);
            bool isClosed = UpArea.낿() || DownArea.낿();
            // The exit is the upper price when UpArea.낿() is true, otherwise the lower price when
            // DownArea.낿() is true, and otherwise lastPrice.
            double exitPrice = (UpArea.낿() ? upperPrice : (DownArea.낿() ? lowerPrice : lastPrice));
            double upperTicks = GetTicks(entryPrice, upperPrice);
            double lowerTicks = GetTicks(entryPrice, lowerPrice);
            // Value of one tick for a quantity of 1 across the lower-to-upper range; it is used
            // for position sizing.
            double unitTickValue = GetTickValue(lowerPrice, upperPrice, 1.0);
            switch (tool.SelectedMode)
            {
            // In Long mode the lower price is the stop and the upper price the target, and the
            // quantity is sized from the ticks to the stop. Short swaps these roles and computes
            // priceChange as entry minus exit, so a move in the trade's favour is positive in both
            // modes.
            case PriceTargetsDataCacheTool.PriceTargetsMode.Long:
                upperTitle = qf.낭낳();
                lowerTitle = qf.낭냈();
                riskReward = GetRiskReward(lowerPrice, entryPrice, upperPrice);
                priceChange = drawingParams.Symbol.FormatPrice(exitPrice - entryPrice);
                quantity = GetQuantity(riskAmount, lowerTicks, unitTickValue);
                tickValue = GetTickValue(lowerPrice, upperPrice, quantity);
                upperAmount = DoubleExtensions.Format(upperTicks * tickValue, 2, false);
                lowerAmount = DoubleExtensions.Format(lowerTicks * unitTickValue * quantity, 2, false);
                break;
            case PriceTargetsDataCacheTool.PriceTargetsMode.Short:
                upperTitle = qf.낭냈();
                lowerTitle = qf.낭낳();
                riskReward = GetRiskReward(upperPrice, entryPrice, lowerPrice);
                priceChange = drawingParams.Symbol.FormatPrice(entryPrice - exitPrice);
                quantity = GetQuantity(riskAmount, upperTicks, unitTickValue);
                tickValue = GetTickValue(lowerPrice, upperPrice, quantity);
                upperAmount = DoubleExtensions.Format(upperTicks * unitTickValue * quantity, 2, false);
                lowerAmount = DoubleExtensions.Format(lowerTicks * tickValue, 2, false);
                break;
            }

            string volumeText = string.Empty;
            PriceTargetsDataCacheTool.VolumeAssetValue volumeAsset;
            switch (volumeAsset = tool.SelectedVolumAsset)
            {
            case PriceTargetsDataCacheTool.VolumeAssetValue.Lot:
                volumeText = quantity.ToString();
                break;
            case PriceTargetsDataCacheTool.VolumeAssetValue.UnitsInConvex:
                // The notional is rounded away from zero, e.g. entry 100.5 with quantity 3 gives
                // 301.5, which becomes 302.
                volumeText = $"{qf.낭낛()}{Math.Round(entryPrice * quantity, MidpointRounding.AwayFromZero)}";
                break;
            case PriceTargetsDataCacheTool.VolumeAssetValue.UnitsInAssets:
                volumeText = $"{quantity.ToString()}{qf.낭냫()}{Math.Round(entryPrice * quantity, MidpointRounding.AwayFromZero)}{qf.냬()}";
                break;
            }

            // Any label view other than Extended or Common leaves the three texts from the
            // previous call unchanged.
            if (tool.LabelView == PriceTargetsDataCacheTool.LabelViewValue.Extended)
            {
                string status = ((!isClosed) ? qf.낭넀() : qf.낭냹());
                낒낣냳 = $"{upperTitle}{qf.낭넉()}{drawingParams.Symbol.FormatPrice(upperPrice)}{qf.냯()}{GetPercent(entryPrice, upperPrice).ToString(qf.낭낥())}{qf.낭낼()}{upperTicks}{qf.낭냥()}{upperAmount}";
                낒낣넋 = $"{status}{qf.낭냽()}{priceChange}{qf.낭낝()}{qf.낭낹()}{qf.낭넉()}{riskReward}{qf.낭내()}{drawingParams.Symbol.FormatPrice(entryPrice)}{qf.낭낯()}{volumeText}";
                낒낣냍 = $"{lowerTitle}{qf.낭넉()}{drawingParams.Symbol.FormatPrice(lowerPrice)}{qf.냯()}{GetPercent(entryPrice, lowerPrice).ToString(qf.낭낥())}{qf.낭낼()}{lowerTicks}{qf.낭냥()}{lowerAmount}";
            }
            else if (tool.LabelView == PriceTargetsDataCacheTool.LabelViewValue.Common)
            {
                string shortStatus = ((!isClosed) ? qf.낭낪() : qf.낭낱());
                낒낣냳 = $"{upperTitle}{qf.낭넉()}{drawingParams.Symbol.FormatPrice(upperPrice)}{qf.냯()}{GetPercent(entryPrice, upperPrice).ToString(qf.낭낥())}{qf.낭냓()}{upperAmount}";
                낒낣넋 = $"{shortStatus}{qf.낭넉()}{priceChange}{qf.낭낝()}{qf.낭냷()}{qf.낭넉()}{riskReward}{qf.낭냌()}{drawingParams.Symbol.FormatPrice(entryPrice)}{qf.낭냊()}{volumeText}";
                낒낣냍 = $"{lowerTitle}{qf.낭넉()}{drawingParams.Symbol.FormatPrice(lowerPrice)}{qf.냯()}{GetPercent(entryPrice, lowerPrice).ToString(qf.낭낥())}{qf.낭냓()}{lowerAmount}";
            }
        }

        /// <summary>
        /// Whole ticks between the two prices, e.g. 100 and 95 with a TickSize of 0.25 give 20.
        /// </summary>
        private double GetTicks(double fromPrice, double toPrice)
        {
            return Math.Round(Math.Abs(fromPrice - toPrice) / drawingParams.Symbol.TickSize);
        }

        /// <summary>
        /// E.g. entry 100, stop 95 and target 110 give 2. A stop equal to the entry divides by zero
        /// and gives infinity, or NaN if the target also equals the entry.
        /// </summary>
        private double GetRiskReward(double stopPrice, double entryPrice, double targetPrice)
        {
            return Math.Round(Math.Abs(targetPrice - entryPrice) / Math.Abs(stopPrice - entryPrice), 2);
        }

        /// <summary>
        /// Percentage distance measured against basePrice and rounded to 2 places, e.g. 100 to 95
        /// gives 5.
        /// </summary>
        private double GetPercent(double basePrice, double price)
        {
            return Math.Round(Math.Abs(basePrice - price) / basePrice * 100.0, 2);
        }

        /// <summary>
        /// The bar's screen X plus half of XScale, truncated to an int.
        /// </summary>
        private int GetBarCenterX(int barIndex)
        {
            return (int)((double)chartWindow.PointsConverter.GetScreenX(barIndex) + chartWindow.XScale / 2.0);
        }

        /// <summary>
        /// A NaN quantity falls back to MinLot. Both values use Side.Buy, so the sign of the result
        /// follows the order of fromPrice and toPrice.
        /// </summary>
        private double GetValueDifference(double fromPrice, double toPrice, double quantity)
        {
            if (double.IsNaN(quantity))
            {
                quantity = drawingParams.Symbol.MinLot;
            }

            double fromValue = drawingParams.Symbol.CalculateValue(Side.Buy, fromPrice, quantity);
            double toValue = drawingParams.Symbol.CalculateValue(Side.Buy, toPrice, quantity);
            return toValue - fromValue;
        }

        /// <summary>
        /// The value change divided by the symbol's tick count between the two prices.
        /// </summary>
        private double GetTickValue(double fromPrice, double toPrice, double quantity)
        {
            return GetValueDifference(fromPrice, toPrice, quantity) / drawingParams.Symbol.CalculateTicks(fromPrice, toPrice);
        }

        /// <summary>
        /// Rounds toward zero at MinLot's decimal precision. E.g. MinLot 0.01, riskAmount 200 and
        /// 30 ticks worth 1.5 each give 200/45 = 4.444..., which becomes 4.44.
        /// </summary>
        private double GetQuantity(double riskAmount, double ticks, double tickValue)
        {
            int valuePrecision = CoreMath.GetValuePrecision((decimal)drawingParams.Symbol.MinLot);
            return Math.Round(riskAmount / (ticks * tickValue), valuePrecision, MidpointRounding.ToZero);
        }

        /// <summary>
        /// Must run before 낿(Coordinates). It also records on the tool whether an account is
        /// present.
        /// </summary>
        internal void 낿(ChartWindow window, ChartRendererDrawingAdvancedParams parameters)
        {
            chartWindow = window;
            drawingParams = parameters;
            tool.AccaountAvailable = drawingParams.Account != null;
        }

        /// <summary>
        /// True once setup has stored both the window and the parameters.
        /// </summary>
        internal bool 낿()
        {
            return drawingParams != null && chartWindow != null;
        }
    }

    /// <summary>
    /// Mutable holder for the line points. Only the middle line has an end point, and
    /// 낿(Coordinates) also uses that end's X to bound the lower area.
    /// </summary>
    class Coordinates
    {
        private PointF middleLineStart;

        private PointF middleLineEnd;

        private PointF upperLineStart;

        private PointF lowerLineStart;

        public PointF MiddleLineStart
        {
            get
            {
                return middleLineStart;
            }

            set
            {
                middleLineStart = value;
            }
        }

        public PointF MiddleLineEnd
        {
            get
            {
                return middleLineEnd;
            }

            set
            {
                middleLineEnd = value;
            }
        }

        public PointF UpperLineStart
        {
            get
            {
                return upperLineStart;
            }

            set
            {
                upperLineStart = value;
            }
        }

        public PointF LowerLineStart
        {
            get
            {
                return lowerLineStart;
            }

            set
            {
                lowerLineStart = value;
            }
        }
    }
}
