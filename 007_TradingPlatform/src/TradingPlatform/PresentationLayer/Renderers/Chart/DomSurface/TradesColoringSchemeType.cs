namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    /// <summary>
    /// Default is 0 and also the value of an uninitialized field of this type.
    /// </summary>
    public enum TradesColoringSchemeType
    {
        Default,
        AggressorFlag,
        TickDirection,
        // the settings' name: the default choice, resolved by the symbol's delta calculation
        None = Default,
    }
}
