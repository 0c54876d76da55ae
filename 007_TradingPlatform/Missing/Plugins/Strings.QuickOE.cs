// Chart centre: the quick order entry's texts and setting names the trading tools renderer reads from the
// hidden string holder (Strings.QuickOE.*): their texts are absent, so each returns a marker made from its own name.
namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static partial class Strings
    {
        public static QuickOEStrings QuickOE { get; } = new QuickOEStrings();

        internal sealed class QuickOEStrings
        {
            public string QuickOE => "{Strings.QuickOE.QuickOE}";
            public string ShowOEPanel => "{Strings.QuickOE.ShowOEPanel}";
            public string PlacingSingleOrMultiple => "{Strings.QuickOE.PlacingSingleOrMultiple}";
            public string NoQuotes => "{Strings.QuickOE.NoQuotes}";
            public string BuyButtonText => "{Strings.QuickOE.BuyButtonText}";
            public string SellButtonText => "{Strings.QuickOE.SellButtonText}";
        }
    }
}
