/*
 * Exports a single "UTC" column. For each bar index it holds the bar's TimeLeft as the value, and
 * its formatted text is the offset of the selected time zone. Initialize must run before GetCells,
 * or AllExportColumns is null.
 */
using System;
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Exporting;

namespace ChartPanel.Export.ChartDataCollectors
{
    /// <summary>
    /// Class to store settings of columns' time status for UTC time
    /// </summary>
    internal class ChartUTCCollector : IChartDataCollector
    {
        public string Name
        {
            get
            {
                return "UTC";
            }
        }

        public IList<ExporterColumn> AllExportColumns { get; private set; }

        public bool IsHidden { get; private set; }

        private TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;

        public ChartUTCCollector(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
        {
            this.chart = chart;
        }

        public void Initialize()
        {
            this.AllExportColumns = new List<ExporterColumn>
            {
                new AdvanceExporterColumn
                {
                    ColumnValueType = ColumnValueType.DateTime,
                    Header = "UTC",
                    Visible = true,
                    IsHidden = true,
                }
            };
            // Resets the collector to visible, even though its one column is created with IsHidden
            // set to true.
            this.IsHidden = false;
        }

        public IEnumerable<ExporterCell> GetCells(int index)
        {
            var cells = new List<ExporterCell>();

            foreach (ExporterColumn column in AllExportColumns)
            {
                if ((column as AdvanceExporterColumn).Visible == false)
                {
                    continue;
                }

                // Every visible column gets the same left time of the main series bar at index.
                DateTime value = chart.MainCashItemSeries.CashItem[index].TimeLeft;
                cells.Add(new ExporterCell
                {
                    Value = value,
                    FormattedValue = FormatUTC(value)
                });
            }

            return cells;
        }

        private string FormatUTC(DateTime dt)
        {
            DateTime converted = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(dt);
            TimeSpan offset = converted - dt;
            // Only the offset is printed, not the time: if dt is 12:00 and the converted time is
            // 15:00, the offset is +3h and the result is "+03:00". The kind is set to Unspecified
            // because DateTimeOffset rejects a Utc-kind time paired with a nonzero offset.
            return new DateTimeOffset(DateTime.SpecifyKind(converted, DateTimeKind.Unspecified), offset).ToString("zzz", Core.Instance.TimeUtils.CultureInfo);
        }
    }

}
