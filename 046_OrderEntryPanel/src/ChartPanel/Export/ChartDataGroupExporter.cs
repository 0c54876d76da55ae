using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using ChartPanel.Export.ChartDataCollectors;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers;
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;

namespace ChartPanel.Export
{
    /// <summary>
    /// Represents data exporter of chart data.
    /// </summary>
    public class ChartDataGroupExporter : IChartDataGroupExporter
    {
        #region Fields
        private readonly Chart chart;
        /// <summary>
        /// <see cref="IChartDataCollector"/> for getting chart DateTime.
        /// </summary>
        private readonly ChartDateTimeCollector dateTimeCollector;
        private readonly ChartUTCCollector utcCollector;
        /// <summary>
        /// <see cref="IChartDataCollector"/> for getting chart Price data.
        /// </summary>
        private IChartDataCollector priceCollector;

        /// <summary>
        /// The all <see cref="IChartDataCollector"/> for getting data from chart` indicators.
        /// </summary>
        private readonly IList<IChartDataCollector> indicatorDataCollectors;
        /// <summary>
        /// <see cref="IChartDataCollector"/> for getting chart VA data.
        /// </summary>
        private readonly IChartDataCollector volumeAnalysisDataCollector;
        /// <summary>
        /// The all <see cref="IChartDataCollector"/> for getting additional data.
        /// </summary>
        private readonly IList<IChartDataCollector> additionalDataCollectors;
        #endregion Fields

        /// <summary>
        /// Gets all data collectors.
        /// </summary>
        public List<IChartDataCollector> ChartDataCollectors
        {
            get
            {
                // A new list is built on every access; the order here fixes the column order of
                // the export: time, UTC, price, indicators, volume analysis, then additional data.
                var collectors = new List<IChartDataCollector> { dateTimeCollector, utcCollector, priceCollector };
                collectors.AddRange(indicatorDataCollectors);
                collectors.Add(volumeAnalysisDataCollector);
                collectors.AddRange(additionalDataCollectors);

                return collectors;
            }
        }

        /// <summary>
        /// Gets the allowed export services.
        /// </summary>
        /// <value>
        /// The allowed export services.
        /// </value>
        public List<IExporter> AllowedExportServices { get; private set; }

        /// <summary>
        /// Gets the default name of the file.
        /// </summary>
        /// <value>
        /// The default name of the file.
        /// </value>
        public string DefaultFileName { get; private set; }

        /// <summary>
        /// Gets or sets the separator item.
        /// </summary>
        /// <value>
        /// The separator item.
        /// </value>
        public ExporterSeparatorItem SeparatorItem { get; set; }

        /// <summary>
        /// Gets the local timezone of the chart.
        /// </summary>
        public TimeZone SourceTimezone
        {
            get => chart.CurrentTimeZone;
        }

        /// <summary>
        /// Gets or sets the Timezone of a file.
        /// </summary>
        public TimeZone? DestinationTimezone
        {
            get;
            set;
        }

        #region Methods
        /// <summary>
        /// Initializes a new instance of the <see cref="ChartDataGroupExporter"/> class.
        /// </summary>
        /// <param name="chart">The chart.</param>
        /// <param name="defaultFileName">Default name of the file.</param>
        public ChartDataGroupExporter(Chart chart, string defaultFileName)
        {
            DefaultFileName = defaultFileName;
            this.chart = chart;
            SeparatorItem = ExporterSeparatorItem.Comma;
            indicatorDataCollectors = new List<IChartDataCollector>();
            additionalDataCollectors = new List<IChartDataCollector>();
            dateTimeCollector = new ChartDateTimeCollector(this.chart);
            utcCollector = new ChartUTCCollector(this.chart);

            volumeAnalysisDataCollector = new ChartVolumeAnalysisCollector(this.chart);
        }
        #endregion Methods
        /// <summary>
        /// Must run before Export, which looks up the exporter in AllowedExportServices.
        /// </summary>
        internal void Initialize()
        {
            dateTimeCollector.Initialize();
            AllowedExportServices = GetExportServices();
        }
        /// <summary>
        /// Populates data exporter with available data collectors.
        /// </summary>
        internal void Populate()
        {
            // Rebuilt on every call so indicators added to or removed from the chart since the
            // last call are reflected.
            indicatorDataCollectors.Clear();

            foreach (var renderer in chart.IndicatorRenderers)
            {
                // Indicators without line series add no columns, so they get no collector.
                if (renderer.Indicator is not null && renderer.Indicator.LinesSeries.Length > 0)
                {
                    var indicatorDataCollector = new ChartIndicatorsDataCollector(renderer.Indicator);
                    indicatorDataCollectors.Add(indicatorDataCollector);
                }
            }

            // Tick charts need the tick collector and a time pattern with milliseconds; other
            // aggregations export OHLC bars.
            if (chart.MainCashItemSeries.CashItem.historicalData.Aggregation is HistoryAggregationTick)
            {
                priceCollector = new ChartTickDataCollector(chart);
            }
            else
            {
                priceCollector = new ChartBarDataCollector(chart);
            }

            if (dateTimeCollector != null)
                dateTimeCollector.UseTicks = chart.MainCashItemSeries.CashItem.historicalData.Aggregation is HistoryAggregationTick;

            // Initialize runs on all collectors, including the date collector again, so column
            // lists are recreated for the current chart.
            foreach (var dataCollector in ChartDataCollectors)
                dataCollector?.Initialize();
        }

        /// <summary>
        /// Adds the <see cref="IChartDataCollector">IChartDataCollector</see> with additional data.
        /// </summary>
        /// <param name="dataCollector">The data collector.</param>
        internal void AddDataCollector(IChartDataCollector dataCollector) => additionalDataCollectors.Add(dataCollector);

        /// <summary>
        /// Gets the exporter data.
        /// </summary>
        /// <returns>Data for exporting.</returns>
        internal ExporterData GetData()
        {
            // Starts at the minimum, so the first row is never skipped as out of order.
            var previousTime = DateTime.MinValue.Ticks;
            var resultColumns = new List<ExporterColumn>();
            var resultRows = new List<ExporterRow>();

            try
            {
                // Only visible columns are added, matching the cells each collector returns for a
                // row.
                for (var index = 0; index < ChartDataCollectors.Count; index++)
                {
                    for (var i = 0; i < ChartDataCollectors[index].AllExportColumns.Count; i++)
                    {
                        var columnOfGroup = ChartDataCollectors[index].AllExportColumns[i];

                        if (columnOfGroup.Visible)
                            resultColumns.Add(columnOfGroup);
                    }
                }

                for (var rowId = 0; rowId < chart.MainCashItemSeries.FIndexList.Count; rowId++)
                {
                    // On intraday periods with active sessions, bars outside the sessions are left
                    // out; daily and longer periods keep every bar.
                    if (chart.Model.SessionsContainer is not null
                        && chart.Model.SessionsContainer.ActiveSessions.Any()
                        && chart.Model.Aggregation.GetPeriod < Period.DAY1
                        && !chart.Model.SessionsContainer.ContainsDate(chart.MainCashItemSeries.CashItem[rowId].TicksLeft))
                        continue;

                    // Skips bars whose start time is before previousTime, so rows run forward in
                    // time.
                    if (chart.MainCashItemSeries.CashItem[rowId].TicksLeft < previousTime)
                        continue;

                    var exporterCells = new List<ExporterCell>();

                    foreach (var dataCollector in ChartDataCollectors)
                    {
                        if (dataCollector.AllExportColumns.Count > 0)
                            exporterCells.AddRange(dataCollector.GetCells(rowId));
                    }

                    // A row is added only when at least one collector gave cells.
                    if (exporterCells.Count > 0)
                        resultRows.Add(new ExporterRow { Cells = exporterCells });
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, $"ChartDataExporter.{nameof(GetData)}");
            }

            return new ExporterData
            {
                Columns = resultColumns,
                Rows = resultRows
            };
        }

        /// <summary>
        /// Exports data collectors` data to selected path.
        /// </summary>
        /// <param name="filePath">The file path for saving.</param>
        public void Export(string filePath)
        {
            // Runs in the background so gathering data does not block the caller; errors are only
            // logged.
            Task.Factory.StartNew(() =>
            {
                try
                {
                    var extension = Path.GetExtension(filePath);
                    // The exporter is picked by file extension, ignoring case, e.g. ".CSV" matches
                    // the service whose Extension is ".csv"; the match includes the leading dot from
                    // Path.GetExtension.
                    var exporter = AllowedExportServices.FirstOrDefault(exporter => string.Equals(exporter.Extension, extension, StringComparison.OrdinalIgnoreCase)).Name;

                    Application.Instance.SendCommand(new ApplicationCommandExport
                    {
                        ExporterName = exporter,
                        exporterParams = new ExporterParams
                        {
                            exporterData = GetData(),
                            FilePath = filePath,
                            OverrideFile = true,
                            SourceTimezone = SourceTimezone,
                            DestinationTimezone = DestinationTimezone,
                            SeparatorItem = SeparatorItem,
                            DateTimePattern = dateTimeCollector.DateTimePattern
                        },
                        Callback = str =>
                        {
                            // An empty or null callback string means success; any other text is
                            // shown as the error message.
                            if (string.IsNullOrEmpty(str))
                                Application.Instance.Notifications.ShowNotification("Export to file", "COMPLETE", "ok", NativeWindowDefaultPositionType.BottomRight);
                            else
                                Core.Instance.PushDealTicket("Failed to export file", str, DealTicketType.Refuse);
                        },
                    });
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, $"ChartDataExporter.{nameof(Export)}");
                }
            });
        }

        /// <summary>
        /// The result is whatever the callback assigned before SendCommand returned, or an empty
        /// list if it was not called.
        /// </summary>
        private List<IExporter> GetExportServices()
        {
            var result = new List<IExporter>();

            Application.Instance.SendCommand(new ApplicationCommandGetExporters()
            {
                Callback = exporters => result = exporters
            });

            return result;
        }
    }
}
