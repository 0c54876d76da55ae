/*
 * Supplies bar prices for export: Initialize builds six columns, each tagged with the PriceType it
 * reads, and GetCells turns one bar index into one cell per visible column, in list order. Keeping
 * that order lets a consumer that collects the visible columns the same way pair each column with
 * its cell. Initialize must run before GetCells, because the column list stays null until then.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace ChartPanel.Export.ChartDataCollectors
{
    /// <summary>
    /// Represents data exporter of chart data.
    /// </summary>
    internal class ChartBarDataCollector : IChartDataCollector
    {
        /// <summary>
        /// The Chart.
        /// </summary>
        protected Chart chart;


        /// <summary>
        /// Gets the name.
        /// </summary>
        public virtual string Name => "Bar data";

        /// <summary>
        /// Gets the all export columns.
        /// </summary>
        public IList<ExporterColumn> AllExportColumns { get; protected set; }

        /// <summary>
        /// Gets a value indicating whether this instance is hidden.
        /// </summary>
        public bool IsHidden { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="ChartBarDataCollector" /> class.
        /// </summary>
        /// <param name="chart">The chart.</param>
        public ChartBarDataCollector(Chart chart)
        {
            this.chart = chart;
        }

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        public virtual void Initialize()
        {
            // Each call builds fresh column objects, so Visible flags or names changed on an
            // earlier list are lost; Ticks and Volume get short display names while their headers
            // keep the longer text.
            AllExportColumns = new List<ExporterColumn>
            {
                new AdvanceExporterColumn
                {
                    ColumnValueType = ColumnValueType.Price,
                    Header = "Open",
                    Visible = true,
                    Tag = PriceType.Open
                },
                new AdvanceExporterColumn
                {
                    ColumnValueType = ColumnValueType.Price,
                    Header = "High",
                    Visible = true,
                    Tag = PriceType.High
                },
                new AdvanceExporterColumn
                {
                    ColumnValueType = ColumnValueType.Price,
                    Header = "Low",
                    Visible = true,
                    Tag = PriceType.Low
                },
                new AdvanceExporterColumn
                {
                    ColumnValueType = ColumnValueType.Price,
                    Header = "Close",
                    Visible = true,
                    Tag = PriceType.Close
                },
                new AdvanceExporterColumn
                {
                    ColumnValueType = ColumnValueType.Price,
                    Header = "Ticks(from bar)",
                    Visible = true,
                    Tag = PriceType.Ticks,
                    FormattedVisualName = "Ticks"
                },
                new AdvanceExporterColumn
                {
                    ColumnValueType = ColumnValueType.Price,
                    Header = "Volume(from bar)",
                    Visible = true,
                    Tag = PriceType.Volume,
                    FormattedVisualName ="Volume"

                },
            };
        }

        /// <summary>
        /// Gets the cells.
        /// </summary>
        /// <param name="index">The index.</param>
        /// <returns></returns>
        public IEnumerable<ExporterCell> GetCells(int index)
        {
            var resultCells = new List<ExporterCell>();

            // The foreach casts every column to AdvanceExporterColumn, so only that type may be
            // placed in AllExportColumns.
            foreach (AdvanceExporterColumn exportColumn in AllExportColumns)
            {
                // Hidden columns yield no cell at all rather than an empty one, e.g. hiding High
                // leaves five cells per row instead of six.
                if (exportColumn.Visible)
                {
                    // The Tag is unboxed to PriceType, so it must hold one, and index must lie
                    // within the main series' cash item range.
                    var value = chart.MainCashItemSeries.CashItem[index, (PriceType)exportColumn.Tag];

                    // FormattedValue uses the value's own ToString, not symbol price formatting.
                    resultCells.Add(new ExporterCell
                    {
                        Value = value,
                        FormattedValue = value.ToString()
                    });
                }
            }
            // An empty list results when no column is visible.
            return resultCells;
        }
    }
}
