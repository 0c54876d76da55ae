/*
 * The part of a tree a hit test lands on: the collapser, text, checkbox, scroll parts, or the
 * column resize and move zones.
 */
namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree
{
    public enum TreeHitTestInfoType
    {
        None,
        Collapser,
        Text,
        CheckBox,
        TopScrollButton,
        BottomScrollButton,
        VerticalScrollActiveZone,
        VerticalScroll,
        ColumnResize,
        ColumnMoving
    }
}
