/*
 * Text area locations numbered from 1, so the default value 0 matches no member.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum TextAreaLocation
    {
        Top = 1,
        Botton = 2
    }
}
