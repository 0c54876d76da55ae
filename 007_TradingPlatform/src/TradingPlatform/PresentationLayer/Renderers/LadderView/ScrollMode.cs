namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    /// <summary>
    /// Contains auto scroll direction of Ladder.
    /// </summary>
    public enum ScrollMode { None, Up, Down, NoScroll }
}
