/*
 * Direction of TPO letters: up, down or none.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public enum TPOChartLetterDirection
    { 
        Up,
        Down,
        None
    }
}
