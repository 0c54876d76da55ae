namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers.Localization
{
    /// <summary>Stand-in for the string holder Localization the table filter editors read (its texts are absent): each
    /// member is a marker made from its name.</summary>
    internal static class Localization
    {
        public const string AND = "{Localization.AND}";
        public const string COLUMNS = "{Localization.COLUMNS}";
        public const string END = "{Localization.END}";
        public const string END_COLOR = "{Localization.END_COLOR}";
        public const string GROUP = "{Localization.GROUP}";
        public const string IF = "{Localization.IF}";
        public const string OF = "{Localization.OF}";
        public const string OR_IF = "{Localization.OR_IF}";
        public const string SELECTED = "{Localization.SELECTED}";
        public const string START = "{Localization.START}";
        public const string START_COLOR = "{Localization.START_COLOR}";
    }
}
