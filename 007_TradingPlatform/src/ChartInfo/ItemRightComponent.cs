using System.Collections.Generic;
using System.Drawing;
using ChartInfo.Base;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace ChartInfo
{
    class ItemRightComponent : ItemLineComponent
    {
        protected override void OnCalculateBounds(Graphics g, ChartWindow w, List<ItemColumn> v)
        {
            base.OnCalculateBounds(g, w, v);
            Rectangle r = Bounds;
            // Pins the line to the chart's top-left corner, 3 pixels in.
            r.X = w.ClientRectangle.Location.X + 3;
            r.Y = w.ClientRectangle.Location.Y + 3;
            Bounds = r;
        }
    }
}
