/*
 * Applies chart MVC commands to a Chart. Each command's ModelDataType chooses which Chart.Model
 * property receives the passed value. Commands whose NeedRefreshChart is true then either refresh
 * the chart at once or, while SuspendRefreshChart is set, only call SetNeedRefresh. Setting the
 * flag around a batch of commands lets them mark the chart instead of refreshing it each time.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Controller;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ChartMvcController : MvcControllerBase<ModelDataType>
    {
        private bool _suspendRefreshChart = false;

        public bool SuspendRefreshChart
        {
            get => _suspendRefreshChart;
            set => _suspendRefreshChart = value;
        }
        private Chart _chart;

        public ChartMvcController(Chart chart)
        {
            _chart = chart;
        }

        /// <summary>
        /// The value is cast to the type its kind expects. A mismatched value throws, and so does a
        /// null value for the bool and enum kinds. Aggregation uses as, so a mismatch stores null
        /// instead of throwing.
        /// </summary>
        protected override void ExecuteCommandInner(IMvcCommand<ModelDataType> command, object value)
        {
            ModelDataType param = command.ModelItem.ItemType;
            switch (param)
            {
                case ModelDataType.Symbol:
                    _chart.Model.Symbol = (Symbol)value;
                    break;
                case ModelDataType.Account:
                    _chart.Model.Account = (Account)value;
                    break;
                case ModelDataType.Aggregation:
                    _chart.Model.Aggregation = value as HistoryAggregation;
                    break;
                case ModelDataType.Style:
                    _chart.Model.ChartDrawingType = (ChartDrawingType)value;
                    break;
                case ModelDataType.Range:
                    // A null or non-range value is skipped here, but the refresh below still runs
                    // because Range needs one.
                    DateTimeRange range = value as DateTimeRange;
                    if (range is not null)
                        _chart.Model.SetRange(range);
                    break;
                case ModelDataType.ShowAllSession:
                    _chart.Model.ShowAllSessions = (bool)value;
                    break;
                case ModelDataType.ShowEmptyBars:
                    _chart.Model.ShowZeroes = (bool)value;
                    // ShowEmptyBars triggers no refresh, so the main series and each valid
                    // overlay's series recompute their indices directly here.
                    _chart.MainCashItemSeries?.RecalculateIndices();
                    foreach(ChartOverlay overlay in _chart.Overlays)
                    {
                        // Invalid overlays are skipped. A renderer series that is not a
                        // ChartCashItemSeries becomes null and is left untouched.
                        if (!overlay.IsValid)
                            continue;
                        ChartCashItemSeries series = overlay.MainPriceRenderer.Series as ChartCashItemSeries;
                        series?.RecalculateIndices();
                    }
                    break;
                case ModelDataType.HistoryType:
                    _chart.Model.ChartHistoryType = (ChartHistoryType)value;
                    break;
            }

            // LastDate and SymbolAccountInterval set nothing above but still reach a refresh
            // through this check. The cast assumes every command passed in is a ChartMvcCommand.
            if (((ChartMvcCommand)command).NeedRefreshChart)
            {
                // When refreshing is suspended, SetNeedRefresh is called instead of
                // RefreshChart(false).
                if (!SuspendRefreshChart)
                    _chart.RefreshChart(false);
                else
                    _chart.SetNeedRefresh();
            }
        }

        public override void Dispose()
        {
            // After the chart is cleared, any further command would dereference null.
            _chart = null;
            base.Dispose();
        }
    }
}
