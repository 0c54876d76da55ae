namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    /// <summary>
    /// Contains trade price direction.
    /// </summary>
    public enum TradePriceDirection { Up, NoChanged, Down }
}
