/*
 * Behaves like 냣넍 in drawing, handles and selection. Only the Title differs, taken from another
 * DrawingType value's description.
 */
namespace 넎
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using 냣;

    internal class 넎낼 : 냣넍
    {
        public override string Title
        {
            get
            {
                return ((DrawingType)62).GetDescription();
            }
        }

        public 넎낼(DataCacheTool dataCacheTool) : base(dataCacheTool)
        {
        }
    }
}
