namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    /// <summary>Stand-in for the string holder Chars (the group-panel tab's delay unit): a marker made from its name.</summary>
    internal static partial class Chars
    {
        public const string MS = "{Chars.MS}";
    }
}
