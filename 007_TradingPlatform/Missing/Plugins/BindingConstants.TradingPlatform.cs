namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder BindingConstants (its texts are absent): each member is a marker made from its name.</summary>
    internal static class BindingConstants
    {
        public const string CommandPropertyName = "{BindingConstants.CommandPropertyName}";
    }
}
