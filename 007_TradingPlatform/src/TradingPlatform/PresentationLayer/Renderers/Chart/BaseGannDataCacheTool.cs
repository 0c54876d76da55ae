/*
 * Base for Gann drawings. Its constructor runs InitBlock, which clears the mirrored flag and sets
 * the ray type to a plain ray.
 */
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract class BaseGannDataCacheTool : DataCacheTool
    {
        public bool mirrored;

        protected BaseGannDataCacheTool()
        {
            InitBlock();
        }

        protected override void InitBlock()
        {
            base.InitBlock();
            mirrored = false;
            RayType = DrawingRayType.Ray;
        }
    }
}
