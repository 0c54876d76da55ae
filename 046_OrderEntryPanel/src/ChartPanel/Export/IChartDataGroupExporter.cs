/*
 * Contract for exporting a group of chart data collectors to one file. It exposes the allowed
 * export services, a default file name, a chosen separator, and a source time zone with an
 * optional destination time zone.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Exporting;

namespace ChartPanel.Export
{
    public interface IChartDataGroupExporter
    {
        List<IChartDataCollector> ChartDataCollectors { get; }
        List<IExporter> AllowedExportServices { get; }
        string DefaultFileName { get; }
        ExporterSeparatorItem SeparatorItem { get; set; }
        TradingPlatform.BusinessLayer.TimeZone SourceTimezone { get; }
        /// <summary>
        /// Nullable, so a destination time zone may be left unset.
        /// </summary>
        TradingPlatform.BusinessLayer.TimeZone? DestinationTimezone { get; set; }

        void Export(string filePath);
    }
}
