namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    /// <summary>
    /// NoCentering is 0, so an unset mode means no centring.
    /// </summary>
    public enum AutoCenteringMode
    {
       NoCentering,
       AutoCentering,
       KeepInView
    }
}
