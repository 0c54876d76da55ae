namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Called with a CashItem and its length before and after it expands.
    /// </summary>
    public delegate void ExpandEventDelegate(CashItem cashItem, int oldLength, int newLength);
}
