/*
 * How TPO markers are drawn: as a marker, as a letter back colour, or as a marker outside.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public enum TPOChartMarkerType
    {
        Marker,
        LetterBackcolor,
        MarkerOutside
    }
}
