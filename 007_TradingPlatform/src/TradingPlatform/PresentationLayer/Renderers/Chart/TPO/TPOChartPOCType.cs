namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    /// <summary>
    /// None is 0; FinalMigrating is a value of its own, not Final combined with Migrating.
    /// </summary>
    public enum TPOChartPOCType
    {
        None,
        Final,
        Migrating,
        FinalMigrating
    }
}
