/*
 * Defines the tick-data column set on top of the bar-data collector. Initialize builds columns
 * from the history types the chart instrument allows for tick aggregation. BidAsk adds a Bid and
 * an Ask column. Last adds a Last column. Each column is tagged with its PriceType.
 */
using System.Collections.Generic;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace ChartPanel.Export.ChartDataCollectors
{
    /// <summary>
    /// Class to store settings of columns' export for ticks data
    /// </summary>
    internal class ChartTickDataCollector : ChartBarDataCollector
    {
        public override string Name
        {
            get
            {
                return "Tick data";
            }
        }

        public ChartTickDataCollector(Chart chart) : base(chart) { }

        public override void Initialize()
        {
            // The list is replaced on every call, so calling Initialize again does not duplicate
            // columns; with no instrument it stays empty.
            AllExportColumns = new List<ExporterColumn>();
            if (chart.Instrument == null)
            {
                return;
            }

            // Tags use PriceType rather than HistoryType, while the headers come from the
            // HistoryType descriptions.
            if ((chart.Instrument.HistoryMetadata.AllowedHistoryTypesHistoryAggregationTick).Contains(HistoryType.BidAsk))
            {
                AllExportColumns.Add(new AdvanceExporterColumn
                {
                    ColumnValueType = ColumnValueType.Decimal,
                    Header = HistoryType.Bid.GetDescription(),
                    Visible = true,
                    Tag = PriceType.Bid
                });

                AllExportColumns.Add(new AdvanceExporterColumn
                {
                    ColumnValueType = ColumnValueType.Decimal,
                    Header = HistoryType.Ask.GetDescription(),
                    Visible = true,
                    Tag = PriceType.Ask
                });
            }

            // Checked apart from BidAsk, so an instrument that allows both gets three columns:
            // Bid, Ask, Last.
            if ((chart.Instrument.HistoryMetadata.AllowedHistoryTypesHistoryAggregationTick).Contains(HistoryType.Last))
            {
                AllExportColumns.Add(new AdvanceExporterColumn
                {
                    ColumnValueType = ColumnValueType.Decimal,
                    Header = HistoryType.Last.GetDescription(),
                    Visible = true,
                    Tag = PriceType.Last
                });
            }
        }
    }
}
