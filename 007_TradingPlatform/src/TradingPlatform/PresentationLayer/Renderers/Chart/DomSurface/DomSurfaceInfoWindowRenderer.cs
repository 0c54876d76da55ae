/*
 * Builds the info window for the DOM surface chart and fills its data with the hovered details.
 * InitializeItems creates three hover rows followed by five interleaved history price and size
 * pairs, thirteen rows in all. GetInfoWindowData attaches the chart's DomSurfaceInfoItem, which
 * those rows read.
 */
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using InfoWindowCore;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    internal class DomSurfaceInfoWindowRenderer : InfoWindowRenderer
    {
        public DomSurfaceInfoWindowRenderer(Chart chart, ChartWindow window) : base(chart, window)
        {
        }

        protected override void InitializeItems()
        {
            allItems = new()
            {
                new DomSurface_TimeTitle_InfoWindowItem(Chart),
                new DomSurface_HoverOrder_InfoWindowItem(Chart),
                new DomSurface_HoverOrderSize_InfoWindowItem(Chart),
            };

            // Indices 0 to 4 each add a price row and then a size row, both made visible, so at
            // most five history entries are shown.
            for (int i = 0; i < 5; i++)
            {
                allItems.Add(new DomSurface_HistoryOrderPrice_InfoWindowItem(Chart, i) { Visible = true });
                allItems.Add(new DomSurface_HistoryOrderSize_InfoWindowItem(Chart, i) { Visible = true });
            }

            // All three showing types share the same list instance, so the rows are identical
            // whichever type is active.
            itemsByShowingType = new Dictionary<InfoWindowShowingType, List<InfoWindowItem>>
            {
                [InfoWindowShowingType.LastChart] = allItems,
                [InfoWindowShowingType.IntradayAbsoluteChart] = allItems,
                [InfoWindowShowingType.TicksAbsoluteChart] = allItems,
            };
        }

        protected override InfoWindowData GetInfoWindowData(ChartCashItemSeries cashItemSeries)
        {
            var data = base.GetInfoWindowData(cashItemSeries);

            // Only a DomSurfaceChart supplies the info item. For any other chart it is not set
            // here.
            if (Chart is DomSurfaceChart domChart)
            {
                data.DomSurfaceInfoItem = domChart.GetInfoItem();
            }

            return data;
        }

        protected override bool CanDraw(object obj)
        {
            // Drawing is allowed for every object passed in.
            return true;
        }
    }
}
