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
        FinalMigrating,
        // 046's TPO "Show POC" hotkey: it toggles between the POC shown (poc) and the price only (price)
        poc = Final,
        price = None
    }
}
