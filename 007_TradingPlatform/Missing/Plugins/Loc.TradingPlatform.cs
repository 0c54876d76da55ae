namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder Loc (its texts are absent): each member is a marker made from its name.</summary>
    internal static partial class Loc
    {
        public const string Entry = "{Loc.Entry}";
        public const string Settings = "{Loc.Settings}";
        public const string Symbol = "{Loc.Symbol}";
    }
}
