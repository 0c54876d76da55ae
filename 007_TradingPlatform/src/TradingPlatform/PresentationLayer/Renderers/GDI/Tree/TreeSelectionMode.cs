/*
 * Tree selection modes; Single and Row are aliases of One, and Multiple is an alias of Multi.
 */
namespace TradingPlatform.PresentationLayer.Renderers.GDI.Tree
{
    public enum TreeSelectionMode
    {
        One, Multi,
        // the lookups' names
        Single = One, Multiple = Multi, Row = One
    }
}
