/*
 * Builds the info window for TPO charts: eleven TPO-specific items are created on the chart and
 * the same list serves all three showing types. When window data is requested, the base data gets
 * the profile under the cursor if the chart is a TPOChart. Bar index checks accept any
 * non-negative index, and drawing is allowed for every object.
 */
namespace TpoCharts
{

   using TradingPlatform.PresentationLayer.Renderers.Chart;
   using System.Collections.Generic;
   using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
   using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;
   using System;
   using TradingPlatform.BusinessLayer;
   using System.Runtime.InteropServices; 
   using TPOInfoWindowItems;

    class TpoInfoWindowRenderer : InfoWindowRenderer  
    { 
        public TpoInfoWindowRenderer(Chart chart, ChartWindow window) : base(chart, window) { 
        } 
        protected override void InitializeItems()
        { 
            List<InfoWindowCore.InfoWindowItem> a = new List<InfoWindowCore.InfoWindowItem>(11); 
            // SetCount makes the list hold 11 slots so AsSpan covers them; without it the span is
            // empty and the first write throws. The count must match the number of items written
            // below.
            CollectionsMarshal.SetCount(a, 11);
            var span = CollectionsMarshal.AsSpan(a);
            int index = 0; 
            span[index++] = new TPODateInfoItem(Chart); 
            span[index++] = new TPOTimeInfoItem(Chart); 
            span[index++] = new TPOCountInfoItem(Chart); 
            span[index++] = new TPOValueAreaHighInfoItem(Chart); 
            span[index++] = new TPOValueAreaLowInfoItem(Chart); 
            span[index++] = new TPOPocInfoItem(Chart); 
            span[index++] = new TPOMidPointInfoItem(Chart); 
            span[index++] = new TPORotationFactorInfoItem(Chart); 
            span[index++] = new TPOVolumeInfoItem(Chart); 
            span[index++] = new TPODeltaInfoItem(Chart); 
            span[index++] = new TPOTradesInfoItem(Chart); 
            allItems = a; 
            // The three showing types share one list instance, so a change to allItems shows
            // for all three.
            itemsByShowingType = new Dictionary<InfoWindowShowingType, List<InfoWindowCore.InfoWindowItem>> { 
                [InfoWindowShowingType.LastChart] = allItems, 
                [InfoWindowShowingType.IntradayAbsoluteChart] = allItems, 
                [InfoWindowShowingType.TicksAbsoluteChart] = allItems, 
            }; 
        } 
        protected override InfoWindowData GetInfoWindowData(ChartCashItemSeries cashItemSeries)
        {
            InfoWindowData a = base.GetInfoWindowData(cashItemSeries);
            // If Chart is not a TPOChart, TPOItem is left as the base call set it.
            if ((object)Chart is TPOChart tPOChart)
            {
                a.TPOItem = tPOChart.GetHoveredProfile();
            } 
            return a;
        }
        protected override bool ValidateDataBarIndex(int dataBarIndex, int cashItemSeriesCount)
        {
            // Only the lower bound is tested; cashItemSeriesCount is not compared, so an index
            // past the series end still passes.
            return dataBarIndex >= 0;
        }
        protected override bool CanDraw(object obj)
        {
            // Returns true for any argument, including null.
            return true;
        }
    }
}
