/*
 * How TPO parts outside the value area are coloured: not at all, with a shadow, or with a custom
 * colour.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public enum TPOOutOfValueAreaColoringMode
    {
        None,
        Shadow,
        CustomColor
    }
}
