/*
 * The drag operation currently running in a tree: scrolling, node drag, column resize or column
 * move.
 */
namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree
{
    public enum TreeMovingType
    {
        None,
        VerticalScroll,
        NodeDrag,
        ColumnResize,
        ColumnMoving
    }
}
