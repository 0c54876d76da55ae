/*
 * Exports per-bar volume analysis statistics. Initialize adds one column per entry of
 * statisticFields, in that order, each tagged with its BarStatisticField. DeltaMapPrice is a
 * string column and the rest are decimal. Every column starts with Visible false, so GetCells
 * returns nothing until columns are made visible. For each visible column, GetCells hands the bar,
 * the previous bar and their volume analysis data to ChartBarStatisticRenderer.GetValue, which
 * computes the value.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace ChartPanel.Export.ChartDataCollectors
{
    /// <summary>
    /// Class to store settings of columns' export for volume analysis
    /// </summary>
    internal class ChartVolumeAnalysisCollector : IChartDataCollector
    {
        public string Name
        {
            get
            {
                return "Time statistic";
            }
        }

        public IList<ExporterColumn> AllExportColumns { get; private set; }

        public bool IsHidden { get; private set; }

        private TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;

        public ChartVolumeAnalysisCollector(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
        {
            this.chart = chart;
        }

        public void Initialize()
        {
            // Rebuilt on each call, so repeated initialization does not duplicate columns.
            AllExportColumns = new List<ExporterColumn>();
            foreach (BarStatisticField field in statisticFields)
            {
                AllExportColumns.Add(new AdvanceExporterColumn
                {
                    ColumnValueType = field == BarStatisticField.DeltaMapPrice ? ColumnValueType.String : ColumnValueType.Decimal,
                    Header = ChartBarStatisticRenderer.GetLocalizedField(field, chart.Model.Symbol.VolumeType),
                    Visible = false,
                    Tag = field
                });
            }
        }

        public IEnumerable<ExporterCell> GetCells(int index)
        {
            var cells = new List<ExporterCell>();
            VolumeAnalysisField regions = default;

            foreach (AdvanceExporterColumn column in AllExportColumns)
            {
                if (column.Visible == false)
                {
                    continue;
                }

                // The cell is added even when the bar has no volume analysis data, so the row
                // keeps one cell per visible column, left empty.
                var cell = new ExporterCell();

                if (chart.MainCashItemSeries.CashItem[index].VolumeAnalysisData != null)
                {
                    var statisticField = (BarStatisticField)column.Tag;
                    IHistoryItem historyItem = chart.MainCashItemSeries.CashItem[index];
                    // For index 0 there is no previous bar, so null is passed for both the
                    // previous item and its data.
                    IHistoryItem prevHistoryItem = index - 1 >= 0 ? chart.MainCashItemSeries.CashItem[index - 1] : null;
                    VolumeAnalysisData vHi = chart.MainCashItemSeries.CashItem[index].VolumeAnalysisData;
                    VolumeAnalysisData prevVHi = index - 1 >= 0 ? chart.MainCashItemSeries.CashItem[index - 1].VolumeAnalysisData : null;
                    var GetValueResult = ChartBarStatisticRenderer.GetValue(statisticField, historyItem, prevHistoryItem, vHi, prevVHi, chart.Model.Symbol, out regions);
                    // DeltaMapPrice keeps the renderer's string; other fields go through
                    // GetDecimalOrDefault, so NaN or huge doubles never reach a decimal cast.
                    cell.Value = statisticField == BarStatisticField.DeltaMapPrice ? GetValueResult.StringValue : GetDecimalOrDefault(GetValueResult.Value);
                    cell.FormattedValue = GetValueResult.StringValue;
                }

                cells.Add(cell);

            }
            return cells;
        }

        /// <summary>
        /// Converts a double value to decimal, clamping infinities and out-of-range values and mapping NaN to zero
        /// </summary>
        private static decimal GetDecimalOrDefault(double value)
        {
            if (double.IsNaN(value))
            {
                return decimal.Zero;
            }

            // The comparison must be >= because (double)decimal.MaxValue rounds to about 7.92e28,
            // and casting a double at or above it to decimal would throw OverflowException; e.g.
            // 1e30 returns decimal.MaxValue.
            if (double.IsPositiveInfinity(value) || value >= (double)decimal.MaxValue)
            {
                return decimal.MaxValue;
            }

            if (double.IsNegativeInfinity(value) || value <= (double)decimal.MinValue)
            {
                return decimal.MinValue;
            }

            // Only values strictly inside the decimal range reach this cast; e.g. 12.5 becomes
            // 12.5m.
            return (decimal)value;
        }

        /// <summary>
        /// List of BarStatisticField to export
        /// </summary>
        public readonly BarStatisticField[] statisticFields = new BarStatisticField[]
            {
            BarStatisticField.Sell,
            BarStatisticField.Buy,
            BarStatisticField.Value,
            BarStatisticField.Change,
            BarStatisticField.Delta,
            BarStatisticField.DeltaPercentage,
            BarStatisticField.PositiveDeltaPercentage,
            BarStatisticField.NegDeltaInPoints,
            BarStatisticField.NegativeDeltaPercentage,
            BarStatisticField.DeltaInPoints,
            BarStatisticField.DeltaSum,
            BarStatisticField.DeltaSumPercentage,
            BarStatisticField.DeltaPositiveSum,
            BarStatisticField.DeltaPositiveSumPercentage,
            BarStatisticField.DeltaNegativeSum,
            BarStatisticField.DeltaNegativeSumPercentage,
            BarStatisticField.DeltaSumInPoints,
            BarStatisticField.UpDeltaInPoints,
            BarStatisticField.UpDeltaPercentage,
            BarStatisticField.PositiveDeltaInPointsSum,
            BarStatisticField.PositiveDeltaInPointSumPercentage,
            BarStatisticField.DownDeltaInPoints,
            BarStatisticField.DownDeltaPercentage,
            BarStatisticField.NegativeDeltaInPointsSum,
            BarStatisticField.NegativeDeltaInPointSumPercentage,
            BarStatisticField.CVD,
            BarStatisticField.CDDPercentage,
            BarStatisticField.DeltaVolume,
            BarStatisticField.PositiveDeltaVolume,
            BarStatisticField.NegativeDeltaVolume,
            BarStatisticField.DeltaVolumeSum,
            BarStatisticField.DeltaVolumeSumPercentage,
            BarStatisticField.DeltaPositiveVolumeSum,
            BarStatisticField.DeltaPositiveVolumeSumPercentage,
            BarStatisticField.DeltaNegativeVolumeSum,
            BarStatisticField.DeltaNegativeVolumeSumPercentage,
            BarStatisticField.CVDV,
            BarStatisticField.DeltaMapPrice,
            BarStatisticField.MaxSell,
            BarStatisticField.MaxBuy,
            };
    }
}
