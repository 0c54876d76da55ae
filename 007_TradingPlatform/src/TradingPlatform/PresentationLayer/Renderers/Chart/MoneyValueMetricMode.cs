namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// SelectedQuantity is 0 and the default.
    /// </summary>
    public enum MoneyValueMetricMode
    {
        SelectedQuantity,
        OneLotQuantity,
        ActualRiskMoney = SelectedQuantity, // the money metric's name for the selected quantity
    }
}
