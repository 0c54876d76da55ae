/*
 * Lets the user drag points of a line vertically with the left mouse button and tracks which point
 * the mouse hovers over. A mouse-down on a point that allows modifying starts a drag, unless
 * ReadOnly is set. During a drag, each mouse move rewrites that point's y from the mouse position
 * and raises OnPointModified, and mouse-up ends the drag. Without a drag, mouse moves only update
 * the hovered point.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Scripts.Dynamic;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Renderer, which can be slided to any point in Y axis.
    /// </summary>
    public class EvnorixStyledModifyableYAxisLineRenderer : EvnorixStyledLineRenderer
    {
        /// <summary>
        /// Checked only on mouse-down, so setting it during a drag does not stop that drag.
        /// </summary>
        bool readOnly;
        protected EvnorixXYSeriesModifyableData movingItem;
        protected EvnorixXYSeriesModifyableData hoveringItem;

        public EvnorixStyledModifyableYAxisLineRenderer(ChartBaseSeries series)
            : base(series)
        {
        }

        public bool ReadOnly
        {
            get
            {
                return readOnly;
            }
            set
            {
                this.readOnly = value;
            }
        }

        /// <summary>
        /// Raised on every mouse move during a drag, with this renderer and the point whose y has
        /// just changed.
        /// </summary>
        public event Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData> OnPointModified;

        /// <summary>
        /// Returns the first modifiable data item whose screen point lies within 8 pixels on each
        /// axis of the mouse. It throws if Series is not a EvnorixChartXYSeries.
        /// </summary>
        protected EvnorixXYSeriesModifyableData GetDataItemByMouse(Point pt, bool onlyAllowModyfying, ChartWindow Window)
        {
            // Items are scanned in series order and the first hit wins; items that are not
            // EvnorixXYSeriesModifyableData are skipped.
            var serie = (EvnorixChartXYSeries)Series;
            for (int i = 0; i < serie.Count; i++)
                if (serie.data[i] is EvnorixXYSeriesModifyableData)
                {
                    var st = (EvnorixXYSeriesModifyableData)serie.data[i];
                    if (!st.AllowModifying && onlyAllowModyfying)
                        continue;
                    
                    var sPt = GetPoint(i, Window);
                    // A 16 by 16 box centered on the point. For a point at 100,50 it covers x 92
                    // to 107 and y 42 to 57, since Rectangle.Contains excludes the right and
                    // bottom edges.
                    var smallRect = new Rectangle((int)sPt.X - 8, (int)sPt.Y - 8, 16, 16);
                    if (smallRect.Contains(pt))
                        return st;
                }
            return null;
        }

        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            var result = base.ProcessMouseDown(e);
            var item = GetDataItemByMouse(e.Location, true, (ChartWindow)e.Window);
            if (item != null)
                if (e.Button == NativeMouseButtons.Left)
                {
                    if (!this.ReadOnly)
                    {
                        // The grabbed item stays in movingItem until mouse-up, and IsModifyingNow
                        // is set for that whole time; mouse capture is also requested.
                        movingItem = item;
                        movingItem.IsModifyingNow = true;
                        e.NeedRedraw = true;
                        e.NeedMouseCapture = true;
                        result = true; // мы обработали событие
                    }
                }
            return result;
        }

        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            var result = base.ProcessMouseMove(e);
            if (movingItem != null)
            {
                if (e.Window != null)
                {
                    // Only y is rewritten and x is left alone, so the point slides along the Y
                    // axis.
                    movingItem.y = ((ChartWindow)e.Window).PointsConverter.GetDataY(e.Location.Y);
                    e.NeedRedraw = true;
                    result = true; // мы обработали событие            
                    if (OnPointModified != null)
                        OnPointModified(this, movingItem);
                }
            }
            else
            {
                if (e.Window != null)
                {
                    // Passing false means items that do not allow modifying are also found; a
                    // redraw is requested only when the hovered item changes.
                    var item = GetDataItemByMouse(e.Location, false, (ChartWindow)e.Window);
                    if (item != hoveringItem)
                    {
                        hoveringItem = item;
                        e.NeedRedraw = true;
                        result = true; // мы обработали событие            
                    }
                }
            }
            return result;
        }

        public override void ProcessMouseLeave(NativeMouseEventArgs e)
        {
            base.ProcessMouseLeave(e);
            // Cleared without requesting a redraw.
            hoveringItem = null;
        }

        public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
        {
            var result = base.ProcessMouseUp(e);
            if (movingItem != null)
            {
                // Ends the drag, but the result from base is returned unchanged, so mouse-up is
                // not reported as handled here.
                movingItem.IsModifyingNow = false;
                movingItem = null;
                e.NeedRedraw = true;
            }
            return result;
        }
    }
}
