/*
 * Vertical placement of a label: above, middle or below.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum LabelVerticalPosition
    { 
        Above, 
        Middle, 
        Below
    }
}
