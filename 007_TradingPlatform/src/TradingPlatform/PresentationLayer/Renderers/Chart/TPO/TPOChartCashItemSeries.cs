/*
 * Reports how many horizontal slots a TPO chart item needs, so that every profile and the
 * technical space between profiles fits. Count adds the profile widths to the side-zone widths and
 * per-profile margin, which are first divided by the window's XScale. Any other item type yields
 * 0.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    using System;
    using System.Linq;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;
    using TradingPlatform.BusinessLayer;

    class TPOChartCashItemSeries : ChartCashItemSeries
    {
        ChartWindow chartWindow;
        TPOChartSettings tpoSettings;
        public TPOChartCashItemSeries(Chart chart, CashItem item, DateTime from, DateTime to, ChartCashItemSeriesSettings seriesSettings, 
            ChartHistoryRangeMode rangeMode, ChartWindow window, TPOChartSettings settings, Boolean firstFlag = true, object tag = null, Boolean secondFlag = false)
            : base(chart, item, from, to, seriesSettings, rangeMode)
        {
            this.chartWindow = window;
            this.tpoSettings = settings;            
        }

        /// <summary>
        /// Example: profile widths 10 and 12 give 22. A technical total of 30 with XScale 4 adds
        /// floor(7.5) = 7, so Count is 29. The floor drops partial slots.
        /// </summary>
        public override Int32 Count
        {
            get
            {
                var itm = this.cashItem as TPOChartCasheItem;
                if (itm != null)
                {
                    var profilesWidth = itm.Profiles.Sum(profile => profile.Width);
                    var technicalWidth = itm.Profiles.Sum(this.GetTechnicalWidth);
                    return profilesWidth + (int)(Math.Floor(technicalWidth / this.chartWindow.XScale));
                }
                return 0;
            }
        }

        /// <summary>
        /// Per-profile extra width: both technical zones plus the configured margin between
        /// profiles. Each profile adds one margin, the last one included.
        /// </summary>
        private int GetTechnicalWidth(TPOChartItem item)
        {
            return item.LeftTechnicalZoneWidth + item.RightTechnicalZoneWidth + this.tpoSettings.MarginBetweenProfiles;
        }
    }
}
