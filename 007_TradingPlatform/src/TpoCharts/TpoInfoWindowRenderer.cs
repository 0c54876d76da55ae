namespace TpoCharts
{

   using TradingPlatform.PresentationLayer.Renderers.Chart;
   using System.Collections.Generic;
   using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
   using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;
   using System;
   using TradingPlatform.BusinessLayer;
   using System.Runtime.InteropServices; 

    /// <summary>
    /// Info window for TPO charts with eleven fixed rows.
    /// </summary>
    class TpoInfoWindowRenderer : InfoWindowRenderer  
    { 
        public TpoInfoWindowRenderer(Chart chart, ChartWindow window) : base(chart, window) { 
        } 
        protected override void InitializeItems()
        { 
            List<InfoWindowItems.InfoWindowItem> a = new List<InfoWindowItems.InfoWindowItem>(11); 
            // SetCount makes the list hold 11 null slots so the span below can assign by position;
            // the count must equal the number of items written, or trailing entries stay null.
            CollectionsMarshal.SetCount(a, 11);
            var span = CollectionsMarshal.AsSpan(a);
            int index = 0; 
            span[index++] = new TpoInfoItem1(Chart); 
            span[index++] = new TpoInfoItem2(Chart); 
            span[index++] = new TpoInfoItem3(Chart); 
            span[index++] = new TpoInfoItem4(Chart); 
            span[index++] = new TpoInfoItem5(Chart); 
            span[index++] = new TpoInfoItem6(Chart); 
            span[index++] = new TpoInfoItem7(Chart); 
            span[index++] = new TpoInfoItem8(Chart); 
            span[index++] = new TpoInfoItem9(Chart); 
            span[index++] = new TpoInfoItem10(Chart); 
            span[index++] = new TpoInfoItem11(Chart); 
            defaultItems = a; 
            // The three showing types share one list instance, so a change to defaultItems shows
            // for all three.
            itemsByShowingType = new Dictionary<InfoWindowShowingType, List<InfoWindowItems.InfoWindowItem>> { 
                [InfoWindowShowingType.LastChart] = defaultItems, 
                [InfoWindowShowingType.IntradayAbsoluteChart] = defaultItems, 
                [InfoWindowShowingType.TicksAbsoluteChart] = defaultItems, 
            }; 
        } 
        protected override InfoWindowData GetInfoWindowData(ChartCashItemSeries cashItemSeries)
        {
            InfoWindowData a = base.GetInfoWindowData(cashItemSeries);
            // The TPO item is added only when the chart is a TPOChart; otherwise the base data is
            // returned unchanged.
            if ((object)Chart is TPOChart tPOChart)
            {
                a.TPOItem = tPOChart.GetTPOItem();
            } 
            return a;
        }
        protected override bool ValidateDataBarIndex(int dataBarIndex, int cashItemSeriesCount)
        {
            // Any non-negative index passes, even one at or past cashItemSeriesCount; the upper
            // bound is not checked here.
            return dataBarIndex >= 0;
        }
        protected override bool CanDraw(object obj)
        {
            return true;
        }
    }
}
