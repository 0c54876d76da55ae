namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    /// <summary>The page's event names the condition editors subscribe to (the DOM's own names, as the buttons use).</summary>
    public static class JsEvents
    {
        public const string Click = "click";
    }
}
