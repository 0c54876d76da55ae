namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    /// <summary>
    /// NoCentering is 0, so an unset mode means no centring.
    /// </summary>
    public enum AutoCenteringMode
    {
       NoCentering,
       AutoCentering,
       KeepInView,
       // 046's DOM trader panel names the modes so
       NoCenter = NoCentering,
       AutoCenter = AutoCentering,
       KeepCenterInView = KeepInView
    }
}
