/*
 * Exports TPO profile statistics for each bar index. Initialize caches the chart's cash item as a
 * TPOChartCasheItem and adds one hidden decimal column per key in the statistic renderer's
 * ColumnsSettings. GetCells finds the profile that covers the index and asks the renderer for each
 * visible column's value. GetCells reads the cached item, so Initialize must have run and found a
 * TPOChartCasheItem first.
 */
using System.Collections.Generic;
using System.Linq;

using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace ChartPanel.Export.ChartDataCollectors
{
    /// <summary>
    /// Class to store statistic data of TPOChart
    /// </summary>
    internal class TPOChartStatisticCollector : IChartDataCollector
    {
        private readonly TPOChart tpoChart;

        private TPOChartCasheItem tpoChartCashItem;

        public TPOChartStatisticCollector(TPOChart tpoChart)
        {
            this.tpoChart = tpoChart;
        }

        public string Name
        {
            get
            {
                return "TPO statistic";
            }
        }

        public IList<ExporterColumn> AllExportColumns { get; private set; }

        /// <summary>
        /// Always false; only the columns' own Visible flags decide what is exported.
        /// </summary>
        public bool IsHidden => false;

        public IEnumerable<ExporterCell> GetCells(int index)
        {
            var cells = new List<ExporterCell>();
            // An index at or past the historical data count gives an empty list.
            if (this.tpoChartCashItem.historicalData.Count > index)
            {
                double ticks = this.tpoChartCashItem[index].TicksLeft;
                // Picks the first profile whose range holds index, bounds included; e.g. with
                // LeftIndex 10 and RightIndex 19, index 15 and index 19 match but index 20 does
                // not.
                TPOChartItem profile = this.tpoChartCashItem.Profiles.FirstOrDefault(p => p.LeftIndex <= index && !(p.RightIndex < index));

                if (profile != null)
                {
                    foreach (AdvanceExporterColumn column in this.AllExportColumns)
                    {
                        if (!column.Visible)
                        {
                            continue;
                        }

                        // Each visible column gets its profile-wide statistic, so every bar inside
                        // the same profile exports the same values.
                        var value = this.tpoChart.tpoChartStatisticrender.GetValue(profile, (TPOChartStatisticRendererItemType)column.Tag);
                        cells.Add(new ExporterCell
                        {
                            Value = value,
                            FormattedValue = value.ToString()
                        });
                    }
                }
            }

            return cells;
        }

        public void Initialize()
        {
            this.tpoChartCashItem = this.tpoChart?.MainCashItemSeries?.CashItem as TPOChartCasheItem;
            // The old list is cleared before being replaced, so any holder of the previous list
            // sees it empty.
            this.AllExportColumns?.Clear();

            this.AllExportColumns = new List<ExporterColumn>();

            // When the chart, renderer or settings are null, the collector ends with no columns
            // and GetCells returns empty lists.
            if (tpoChart?.tpoChartStatisticrender?.ColumnsSettings != null)
            {
                foreach (TPOChartStatisticRendererItemType item in tpoChart.tpoChartStatisticrender.ColumnsSettings.Keys)
                {
                    this.AllExportColumns.Add(new AdvanceExporterColumn
                        {
                            ColumnValueType = ColumnValueType.Decimal,
                            Header =  TPOChartStatisticRenderer.GetLocalized(item),
                            Visible = false,
                            Tag = item
                        });
                }
            }
        }
    }
}
