/*
 * Fits the vertical price range and zoom of a TPO chart window to its data. AutoFit uses one of
 * two paths. On the first load, it spans the high–low range of all history bars and picks the
 * largest zoom step that fits the window height. After a symbol switch, it centres on the last
 * profile and widens the range tick by tick until each TPO square is no taller than before.
 * previousScaleValue is set only in RememberPreviousScalingParameters, so that method must run
 * before the switch for the old square height to carry over. CalculateSquareHeight is shared by
 * both methods.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Drawing.Drawing2D;

    using TradingPlatform.BusinessLayer;

    public class TPOChartChartWindow : ChartWindow
    {
        #region Fields
        /// <summary>
        /// Backing field for the TPOChart property. AutoFit returns at once while it is null.
        /// </summary>
        private TPOChart TPOChart_byte;
        private static List<Int32> DefaultZoomValues_256;
        private static List<Int32> ActiveZoomValues_256;

        /// <summary>
        /// Last symbol AutoFit handled. It stops a second fit for the same symbol and tells the
        /// first load apart from a switch.
        /// </summary>
        private Symbol previousSymbol = null;
        /// <summary>
        /// Square height saved by RememberPreviousScalingParameters. It is read only when AutoFit
        /// fits after a symbol switch.
        /// </summary>
        private int previousScaleValue;
        #endregion

        #region Properties

        internal TPOChart TPOChart
        {
            get
            {
                return this.TPOChart_byte;
            }
            set
            {
                this.TPOChart_byte = value;
            }
        }
        #endregion

        public TPOChartChartWindow(ChartPriceScaleRenderer priceScaleRender, ChartPriceScaleRenderer leftPriceScaleRender) : base(priceScaleRender, leftPriceScaleRender)
        {
        }

        /// <summary>
        /// Returns the shared static list itself, so every window sees the same instance.
        /// </summary>
        public override List<int> ActiveZoomLevels
        {
            get { return ActiveZoomValues_256; }
        }

        public override List<int> MainStepsZoomValues
        {
            get { return DefaultZoomValues_256; }
        }

        /// <summary>
        /// ActiveZoomValues_256 is the finer, ascending list that AutoFit scans. Its order matters,
        /// because the scan stops at the first value that no longer fits.
        /// </summary>
        static TPOChartChartWindow()
        {
            TPOChartChartWindow.DefaultZoomValues_256 = new List<int>() { 1, 2, 4, 6, 8, 10, 12, 14, 16, 18, 20, 26, 50, 76, 100, 150, 200 };
            TPOChartChartWindow.ActiveZoomValues_256 = new List<int>();
            TPOChartChartWindow.ActiveZoomValues_256.Add(1);
            TPOChartChartWindow.ActiveZoomValues_256.Add(2);
            TPOChartChartWindow.ActiveZoomValues_256.Add(4);
            TPOChartChartWindow.ActiveZoomValues_256.Add(6);
            TPOChartChartWindow.ActiveZoomValues_256.Add(8);
            TPOChartChartWindow.ActiveZoomValues_256.Add(10);
            TPOChartChartWindow.ActiveZoomValues_256.Add(12);
            TPOChartChartWindow.ActiveZoomValues_256.Add(14);
            TPOChartChartWindow.ActiveZoomValues_256.Add(16);
            TPOChartChartWindow.ActiveZoomValues_256.Add(18);
            TPOChartChartWindow.ActiveZoomValues_256.Add(20);
            TPOChartChartWindow.ActiveZoomValues_256.Add(22);
            TPOChartChartWindow.ActiveZoomValues_256.Add(24);

            TPOChartChartWindow.ActiveZoomValues_256.Add(28);
            TPOChartChartWindow.ActiveZoomValues_256.Add(32);
            TPOChartChartWindow.ActiveZoomValues_256.Add(34);
            TPOChartChartWindow.ActiveZoomValues_256.Add(36);
            TPOChartChartWindow.ActiveZoomValues_256.Add(38);
            TPOChartChartWindow.ActiveZoomValues_256.Add(40);

            TPOChartChartWindow.ActiveZoomValues_256.Add(44);
            TPOChartChartWindow.ActiveZoomValues_256.Add(46);
            TPOChartChartWindow.ActiveZoomValues_256.Add(50);
            TPOChartChartWindow.ActiveZoomValues_256.Add(54);
            TPOChartChartWindow.ActiveZoomValues_256.Add(56);
            TPOChartChartWindow.ActiveZoomValues_256.Add(60);
            TPOChartChartWindow.ActiveZoomValues_256.Add(64);
            TPOChartChartWindow.ActiveZoomValues_256.Add(68);
            TPOChartChartWindow.ActiveZoomValues_256.Add(72);
            TPOChartChartWindow.ActiveZoomValues_256.Add(76);
            TPOChartChartWindow.ActiveZoomValues_256.Add(80);
            TPOChartChartWindow.ActiveZoomValues_256.Add(90);
            TPOChartChartWindow.ActiveZoomValues_256.Add(96);
            TPOChartChartWindow.ActiveZoomValues_256.Add(100);
            TPOChartChartWindow.ActiveZoomValues_256.Add(110);
            TPOChartChartWindow.ActiveZoomValues_256.Add(130);
            TPOChartChartWindow.ActiveZoomValues_256.Add(150);
            TPOChartChartWindow.ActiveZoomValues_256.Add(170);
            TPOChartChartWindow.ActiveZoomValues_256.Add(200);
        }

        /// <summary>
        /// Any exception, such as one from a missing last profile, is logged rather than thrown.
        /// </summary>
        public override void AutoFit(bool reset = false)
        {
            try
            {
                if (this.TPOChart == null || this.TPOChart.CashItem == null || this.TPOChart.CashItem.historicalData == null || this.TPOChart.Model.Symbol == null)
                    return;
                if (this.TPOChart.Model.Symbol.State == BusinessObjectState.Building)
                    return;
                // A reset only scrolls to the start and leaves the scale unchanged.
                if (reset)
                {
                    this.TPOChart.ToBegin();
                    return;
                }
                if (this.TPOChart.Model.Symbol == this.previousSymbol)
                    return;
                int verticalChartSize = this.ClientRectangle.Height;

                bool loadMode = false;
                var scaleValue = 1;
                // On the first call, an existing non-default Y range is kept as is, and only the
                // symbol is recorded.
                if (this.previousSymbol == null)
                {
                    if (!FminFloatY.IsNanOrDefault() && !FmaxFloatY.IsNanOrDefault())
                    {
                        this.previousSymbol = this.TPOChart.Model.Symbol;
                        return;
                    }
                }
                else
                {
                    loadMode = true;
                    // With FixedRatio, the target is the current XScale. Otherwise it is the
                    // remembered square height, at least 1.
                    scaleValue = this.TPOChart.TPOChartSettings.FixedRatio ? (int)XScale : Math.Max(1, this.previousScaleValue);
                }
                this.previousSymbol = this.TPOChart.Model.Symbol;

                if (loadMode)
                {
                    var lowerValue = SCALE_LIMIT;
                    var higherValue = double.MinValue;
                    double middlePrice;
                    Int32 step = 0;
                    Int32 squareHeight = Int32.MaxValue;
                    // The midpoint is taken from the highest and lowest price keys of the last
                    // profile.
                    var lastProfile = ((TPOChartCasheItem)this.TPOChart.CashItem).Profiles.LastOrDefault();
                    middlePrice = (lastProfile.Profiles.Keys.ToArray().Max() + lastProfile.Profiles.Keys.ToArray().Min()) / 2d;
                    // Example without FixedRatio: height 400, tick 0.25, CustomStep 1, target 10.
                    // At step 19 the square height is round(400/9.5 × 0.25) = 11, so the loop
                    // continues. At step 20 it is 10, so the loop stops. With FixedRatio and
                    // XScale of at least 1, step 1 already matches, giving one tick either side.
                    while (squareHeight > scaleValue)
                    {
                        step++;
                        higherValue = middlePrice + this.TPOChart.Model.Symbol.TickSize * step;
                        lowerValue = middlePrice - this.TPOChart.Model.Symbol.TickSize * step;
                        squareHeight = CalculateSquareHeight(this.XScale, verticalChartSize / (higherValue - lowerValue));
                    }
                    this.SetMinMaxScale(higherValue, lowerValue);
                }
                else
                {
                    var minVal = SCALE_LIMIT;
                    var maxVal = double.MinValue;

                    // Scans every history bar for the lowest low and the highest high.
                    for (var i = 0; i < this.TPOChart.CashItem.historicalData.Count; i++)
                    {
                        var el = this.TPOChart.CashItem.historicalData[i, SeekOriginHistory.Begin];
                        minVal = Math.Min(minVal, el[PriceType.Low]);
                        maxVal = Math.Max(maxVal, el[PriceType.High]);
                    }
                    this.SetMinMaxScale(maxVal, minVal);

                    // Number of TPO rows in the range, where one row is TickSize × CustomStep of
                    // price.
                    var numberOfTicks = (maxVal - minVal) / (this.TPOChart.Model.Symbol.TickSize * this.TPOChart.TPOChartSettings.CustomStep);
                    var zoomIndex = 0;
                    // Example: range 5, tick 0.25, step 1 gives 20 rows. With height 500, 24 × 20
                    // = 480 fits, while 28 × 20 = 560 does not, so 24 is chosen. If even 1 fails,
                    // Max(0, -1) still picks 1. If all fit, the last value, 200, is used.
                    while (zoomIndex < ActiveZoomValues_256.Count && ActiveZoomValues_256[zoomIndex] * numberOfTicks < verticalChartSize)
                    {
                        zoomIndex++;
                    }
                    CheckAndSetXScale(ActiveZoomValues_256[Math.Max(0, zoomIndex - 1)]);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, nameof(AutoFit), LoggingLevel.Error, null);
            }
        }

        /// <summary>
        /// Saves the current square height for the next AutoFit after a symbol switch.
        /// </summary>
        public void RememberPreviousScalingParameters()
        {
            if (this.TPOChart.Model.Symbol != null)
            {
                this.previousScaleValue = CalculateSquareHeight(this.XScale, this.YScale);
            }
        }

        /// <summary>
        /// Height of one TPO square, never below 1. With FixedRatio it is xScale. Otherwise it is
        /// yScale times the price of one row, rounded. Example: yScale 40, tick 0.25, CustomStep 2
        /// gives 20.
        /// </summary>
        public int CalculateSquareHeight(double xScale, double yScale)
        {
            return (int)Math.Max(1, this.TPOChart.TPOChartSettings.FixedRatio ? xScale : Math.Round(yScale * this.TPOChart.Model.Symbol.TickSize * this.TPOChart.TPOChartSettings.CustomStep));
        }
    }
}
