// The level-1 bar date/time item's format choice (src/_'s ToolbarRendererLevel1DateTimeItem), absent from the repository:
// the item keeps the text the base formats, or shows the long time (낒냭냇) of its DateTime value.
namespace 난
{
    internal enum Level1DateTimeFormat
    {
        Default,
        낒냭냇
    }
}
