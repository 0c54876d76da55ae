/*
 * Vertical scroll directions for a tree, with None as 2.
 */
namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree
{
    public enum ScrollingType
    { 
        VerticalScrollUp, 
        VerticalScrollDown,
        None
    }
}
