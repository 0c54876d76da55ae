/*
 * Tree node states; All is 0 and None comes last, at 3.
 */
namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree
{
    public enum NodeStateEnum
    {
        All, Collapsed, Expanded, None
    }
}
