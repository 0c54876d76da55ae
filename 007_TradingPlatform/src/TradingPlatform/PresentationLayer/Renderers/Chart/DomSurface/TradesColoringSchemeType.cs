namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    /// <summary>
    /// Default is 0 and also the value of an uninitialized field of this type.
    /// </summary>
    public enum TradesColoringSchemeType
    {
        Default,
        AggressorFlag,
        TickDirection
    }
}
