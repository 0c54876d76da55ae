namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// None sits in the middle with value 2; ScaleMarker, value 0, is the default.
    /// </summary>
    public enum ChartPriceIndicatorType
    {
        ScaleMarker,
        ScaleMarkerWithLine,
        None,
        ScaleMarkerWithLineToCur,
        // the DOM surface chart's names: the marker with the bid/ask line, the plain marker
        Filled = ScaleMarkerWithLine,
        Simple = ScaleMarker,
    }

}
