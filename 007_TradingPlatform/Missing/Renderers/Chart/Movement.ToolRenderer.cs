// Chart centre: the drag state the tool renderer reads under names the class lacks: the index of the point
// being dragged (-1: the whole tool moves) and whether the tool is still being created.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Movement
    {
        internal int MovingPointIndex = -1;

        internal bool IsCreating;
    }
}
