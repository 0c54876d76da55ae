/*
 * Exports the line values of one technical indicator. Initialize adds one decimal column per
 * indicator line, tagged with that line's index. For each visible column, GetCells reads the
 * indicator value at the given bar index for the tagged line. Initialize must run before GetCells,
 * or there are no columns and no cells.
 */
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Exporting;

namespace ChartPanel.Export.ChartDataCollectors
{
    /// <summary>
    /// Class to store settings of columns' export for technical indicators
    /// </summary>
    internal class ChartIndicatorsDataCollector : IChartDataCollector
    {
        public string Name
        {
            get
            {
                return indicator.ShortName;
            }
        }

        public IList<ExporterColumn> AllExportColumns { get; }

        /// <summary>
        /// Never assigned in this class, so it stays false.
        /// </summary>
        public bool IsHidden { get; private set; }

        /// <summary>
        /// Technical indicators
        /// </summary>
        private Indicator indicator;

        public ChartIndicatorsDataCollector(Indicator indicator)
        {
            this.indicator = indicator;
            this.AllExportColumns = new List<ExporterColumn>();
        }

        public void Initialize()
        {
            for (var i = 0; i < indicator.LinesSeries.Length; i++)
            {
                // Header joins the indicator and line names, e.g. ShortName "SMA" and line "Fast"
                // give "SMA_Fast"; Tag keeps the line index i for GetCells.
                AllExportColumns.Add(new AdvanceExporterColumn
                {
                    ColumnValueType = ColumnValueType.Decimal,
                    Header = indicator.ShortName + "_" + indicator.LinesSeries[i].Name,
                    Visible = true,
                    IsHidden = true,
                    FormattedVisualName = indicator.LinesSeries[i].Name ?? "",
                    Tag = i
                });
            }
        }

        public IEnumerable<ExporterCell> GetCells(int index)
        {
            var cells = new List<ExporterCell>();

            foreach (AdvanceExporterColumn column in AllExportColumns)
            {
                // Columns that are not visible give no cell, so the cell list matches the visible
                // columns in order.
                if (column.Visible == false)
                {
                    continue;
                }

                // Tag is cast back to the line index stored by Initialize.
                double value = indicator.GetValue(index, (int)column.Tag);
                cells.Add(new ExporterCell
                {
                    Value = value,
                    FormattedValue = value.ToString()
                });
            }

            return cells;
        }
    }
}
