/*
 * Selection states of a drawing; NoSelected is an alias of None, so both are 0.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum SelectionState
    {
        None, 
        Hovered, 
        Selected,
        Created,
        NoSelected = None, // the tool renderer's name
    }
}
