/*
 * Extends the formatted X-axis series with a parallel list of DateTime values. When data is copied
 * in from another series of the same type, the new dates are copied too.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace AccountPerformancePanel.Business
{
    internal class ChartXDataFormattedSeries : EvnorixChartFormattedValuesSeriesItem
    {
        public List<DateTime> DateTimeData { get; set; }

        public ChartXDataFormattedSeries()
        {
            DateTimeData = new List<DateTime>();
        }

        public override void UpdateDataFromSerie(ChartDataSerie serie)
        {
            base.UpdateDataFromSerie(serie);
            // Only the dates past the current count are appended. With 3 local dates and 5 in the
            // source, indices 3–4 are copied. The source must hold at least as many dates, because
            // GetRange throws on a negative count.
            if(serie as ChartXDataFormattedSeries is { } xSerie)       
                DateTimeData.AddRange(xSerie.DateTimeData.GetRange(DateTimeData.Count, xSerie.DateTimeData.Count- DateTimeData.Count));          
        }
    }
}
