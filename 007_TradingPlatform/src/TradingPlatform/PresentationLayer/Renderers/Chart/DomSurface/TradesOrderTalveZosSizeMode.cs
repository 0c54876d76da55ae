namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    /// <summary>
    /// Auto is 0, so a field left unset reads as Auto.
    /// </summary>
    public enum TradesOrderTalveZosSizeMode
    {
        Auto,
        Custom,
        Automatically = Auto, // 046's DOM surface quick settings' name
    }
}
