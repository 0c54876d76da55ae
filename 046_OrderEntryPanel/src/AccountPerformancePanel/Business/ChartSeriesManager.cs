/*
 * Builds the chart data for account performance and exports it. The chart holds one X series and
 * three value series, for balance, returns and drawdown. SetData appends one point to all four
 * series together, so index i refers to the same trade in every list. The X series records an
 * ordinal counter, the UTC time and a display label for each point. GetExporterData reads those
 * same lists back row by row. Clear empties all of them and restarts the counter.
 */
using System;
using System.Linq;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Exporting;

namespace AccountPerformancePanel.Business
{
    internal class ChartSeriesManager
    {
        /// <summary>
        /// The X value given to the next point; it goes up by one in each SetData call and returns
        /// to 0 in Clear.
        /// </summary>
        private int itemCounter;
        public ChartFormattedValuesSeries ChartFormattedValuesSeries { get; private set; }
        public ChartXDataFormattedSeries XSerie { get; private set; }
        public ChartDataSerie TradeResultSerie { get; private set;}
        public ChartDataSerie ReturnsSerie { get; private set; }
        public ChartDataSerie DrawdownSerie { get; private set; }    
        /// <summary>
        /// True once SetData has added at least one point.
        /// </summary>
        public bool IsInitialized => XSerie.Data.Any();
        
        /// <summary>
        /// The X series goes into the container first, then balance, returns and drawdown, each
        /// value series with its own colour.
        /// </summary>
        public ChartSeriesManager()
        {
            ChartFormattedValuesSeries = new ChartFormattedValuesSeries();
            ChartFormattedValuesSeries.Series.Add(XSerie = new ChartXDataFormattedSeries());
            ChartFormattedValuesSeries.Series.Add(TradeResultSerie = new ChartDataSerie() { Color = Color.FromArgb(55, 219, 186) });
            ChartFormattedValuesSeries.Series.Add(ReturnsSerie = new ChartDataSerie() { Color =  Color.Green});
            ChartFormattedValuesSeries.Series.Add(DrawdownSerie = new ChartDataSerie() { Color =  Color.Yellow});     
        }

        /// <summary>
        /// Every list is emptied and the counter reset together, so the series stay equal in
        /// length.
        /// </summary>
        internal void Clear()
        {
            itemCounter = 0;
            XSerie.StrData.Clear();
            XSerie.DateTimeData.Clear();
            XSerie.Data.Clear();
            TradeResultSerie.Data.Clear();
            ReturnsSerie.Data.Clear();
            DrawdownSerie.Data.Clear();

        }

        /// <summary>
        /// Each call adds exactly one entry to every list, which keeps the indexes in step across
        /// series.
        /// </summary>
        internal void SetData(DateTime utcDatetime , double balance, double returns, double drawdown)
        {
            // Only the label shown uses the selected time zone. DateTimeData keeps the UTC time,
            // and that is the value exported.
            var date = utcDatetime.ToSelectedTimeZone();
            XSerie.DateTimeData.Add(utcDatetime);
            XSerie.StrData.Add(date.ToShortDateString() + " " + date.ToLongTimeString());
            // Points are spaced by ordinal, not by time, so trades an hour apart and trades a week
            // apart sit one step apart.
            XSerie.Data.Add(itemCounter++);
            TradeResultSerie.Data.Add(balance);
            ReturnsSerie.Data.Add(returns);
            DrawdownSerie.Data.Add(drawdown);
        }

        /// <summary>
        /// Produces four columns, Date time, Balance, Returns % and Drawdowns, and one row per X
        /// point, with cells in the same order.
        /// </summary>
        internal ExporterData GetExporterData()
        {
            
            var data = new ExporterData();
            data.Columns.Add(new ExporterColumn()
            {
                ColumnValueType = ColumnValueType.DateTime,
                Header = "Date time",
                Visible = true
            });
            data.Columns.Add(new ExporterColumn()
            {
                ColumnValueType = ColumnValueType.Double,
                Header = "Balance",
                Visible = true
            });
            data.Columns.Add(new ExporterColumn()
            {
                ColumnValueType = ColumnValueType.Double,
                Header = "Returns, %",
                Visible = true
            });
            data.Columns.Add(new ExporterColumn()
            {
                ColumnValueType = ColumnValueType.Double,
                Header = "Drawdowns",
                Visible = true
            });
            var count = XSerie.Data.Count;
            for (int i = 0 ; i < count ; i++)
            {
                var row = new ExporterRow();
                // A cell is added only when its series has an entry at index i. A row whose series
                // are all shorter than i has no cells and is left out below.
                if (XSerie.Data.Count > i) 
                    row.Cells.Add(new ExporterCell() { Value = XSerie.DateTimeData[i] });

                if (TradeResultSerie.Data.Count > i) 
                    row.Cells.Add(new ExporterCell() { Value = TradeResultSerie.Data[i] });

                if (ReturnsSerie.Data.Count > i)
                    row.Cells.Add(new ExporterCell() { Value = ReturnsSerie.Data[i] });

                if (DrawdownSerie.Data.Count > i) 
                    row.Cells.Add(new ExporterCell() { Value = DrawdownSerie.Data[i] });

                if (row.Cells.Count > 0) 
                    data.Rows.Add(row);
            }
            return data;
        }
    }
}
