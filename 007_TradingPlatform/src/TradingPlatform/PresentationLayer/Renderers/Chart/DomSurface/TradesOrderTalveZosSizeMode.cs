namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    /// <summary>
    /// Auto is 0, so a field left unset reads as Auto.
    /// </summary>
    public enum TradesOrderTalveZosSizeMode
    {
        Auto,
        Custom
    }
}
