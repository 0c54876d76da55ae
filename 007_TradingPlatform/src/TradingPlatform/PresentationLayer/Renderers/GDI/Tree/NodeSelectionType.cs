/*
 * Whether selecting a tree node covers only its text or all of it.
 */
namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree
{
    public enum NodeSelectionType
    {
        Text,
        All
    }
}
