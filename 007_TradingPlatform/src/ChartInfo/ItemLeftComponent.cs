/*
 * Places the single-line strip at the chart's bottom-left: the base computes its size, then it is
 * set 2 pixels in from the client's left and 25 pixels above its bottom.
 */
using System.Collections.Generic;
using System.Drawing;
using ChartInfo.Base;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace ChartInfo
{
    class ItemLeftComponent : ItemLineComponent
    {
        const int MARGIN_BOTOM = 25;

        protected override void OnCalculateBounds(Graphics g, ChartWindow w, List<ItemColumn> v)
        {
            base.OnCalculateBounds(g, w, v);
            Rectangle r = Bounds;
            r.X = w.ClientRectangle.Location.X + 2;
            r.Y = w.ClientRectangle.Bottom - MARGIN_BOTOM;
            Bounds = r;
        }
    }
}
