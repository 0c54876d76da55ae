namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder BrowserEventsData (its texts are absent): each member is a marker made from its name.</summary>
    internal static class BrowserEventsData
    {
        public const string Text = "{BrowserEventsData.Text}";
    }
}
