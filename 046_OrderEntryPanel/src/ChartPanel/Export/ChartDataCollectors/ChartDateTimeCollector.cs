using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers;

namespace ChartPanel.Export.ChartDataCollectors
{
    /// <summary>
    /// Represents data collector of chart DateTime.
    /// </summary>
    internal class ChartDateTimeCollector : IChartDataCollector
    {
        /// <summary>
        /// The chart.
        /// </summary>
        private Chart chart;

        /// <summary>
        /// Gets the name.
        /// </summary>
        public string Name => "DateTime";

        /// <summary>
        /// Gets the all export columns.
        /// </summary>
        public IList<ExporterColumn> AllExportColumns { get; private set; }

        /// <summary>
        /// Gets a value indicating whether this instance is hidden.
        /// </summary>
        public bool IsHidden { get; private set; }

        private bool useTicks;

        /// <summary>
        /// Gets or sets a value indicating if the ticks are used as part of date and time.
        /// </summary>
        internal bool UseTicks
        {
            get => useTicks;

            set
            {
                useTicks = value;
                // The pattern is rebuilt whenever UseTicks changes, so DateTimePattern always
                // matches the current flag.
                DateTimePattern = GetDateTimePattern(value);
            }
        }

        /// <summary>
        /// Gets the date and time pattern.
        /// </summary>
        internal string DateTimePattern { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="ChartDateTimeCollector" /> class.
        /// </summary>
        /// <param name="chart">The chart.</param>
        public ChartDateTimeCollector(Chart chart)
        {
            this.chart = chart;
            // Goes through the setter so DateTimePattern is set from the start.
            UseTicks = false;
        }

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        public void Initialize()
        {
            AllExportColumns = new List<ExporterColumn>
            {
                new AdvanceExporterColumn
                {
                    ColumnValueType = ColumnValueType.DateTime,
                    Header = "DateTime",
                    Visible = true,
                    IsHidden = true
                }
            };
            // The collector and its column are marked hidden, but the column stays visible, so its
            // cells are still exported.
            IsHidden = true;
        }

        /// <summary>
        /// Gets the cells.
        /// </summary>
        /// <param name="index">The index.</param>
        /// <returns></returns>
        public IEnumerable<ExporterCell> GetCells(int index)
        {
            var resultCells = new List<ExporterCell>();

            foreach (var exportColumn in AllExportColumns)
            {
                if (((AdvanceExporterColumn)exportColumn).Visible)
                {
                    // TimeLeft is the bar's open time in UTC; it is converted to the selected time
                    // zone only for the text.
                    var value = chart.MainCashItemSeries.CashItem[index].TimeLeft;

                    resultCells.Add(new ExporterCell
                    {
                        Value = value,
                        FormattedValue = FormatDateTime(value)
                    });
                }
            }

            return resultCells;
        }

        private string FormatDateTime(DateTime dt) => Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(dt)
            .ToString(DateTimePattern, Core.Instance.TimeUtils.CultureInfo);

        private string GetDateTimePattern(bool withTicks)
        {
            // Built from the platform's culture, e.g. "M/d/yyyy h:mm:ss tt" for a short date plus
            // long time.
            string result = $"{Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.ShortDatePattern} {Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.LongTimePattern}";

            if (withTicks)
                result = Regex.Replace(result, @"(:ss|:s)", @"$1.fff");

            return result;
        }
    }
}
