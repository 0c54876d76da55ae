// Chart centre: stand-in for the hidden string holder ResLocalizer the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class ResLocalizer
{
    public const string LocalizedResourceCancelBracket = "{ResLocalizer.LocalizedResourceCancelBracket}";
    public const string LocalizedResourceCancelBreakeven = "{ResLocalizer.LocalizedResourceCancelBreakeven}";
    public const string LocalizedResourceCancelQuantity = "{ResLocalizer.LocalizedResourceCancelQuantity}";
    public const string LocalizedResourceCancelSlBreakeven = "{ResLocalizer.LocalizedResourceCancelSlBreakeven}";
    public const string LocalizedResourceChange = "{ResLocalizer.LocalizedResourceChange}";
    public const string LocalizedResourceFormTradingOperations = "{ResLocalizer.LocalizedResourceFormTradingOperations}";
    public const string LocalizedResourceOrder = "{ResLocalizer.LocalizedResourceOrder}";
    public const string LocalizedResourcePluginTradingQuickOE = "{ResLocalizer.LocalizedResourcePluginTradingQuickOE}";
    public const string LocalizedResourceQuantity = "{ResLocalizer.LocalizedResourceQuantity}";
    public const string LocalizedResourceQuestionSellChangeToMarket = "{ResLocalizer.LocalizedResourceQuestionSellChangeToMarket}";
    public const string LocalizedResourceSlBreakeven = "{ResLocalizer.LocalizedResourceSlBreakeven}";
    public const string LocalizedResourceTradingMenuClosePositions = "{ResLocalizer.LocalizedResourceTradingMenuClosePositions}";
    public const string LocalizedResourceTradingMenuSlBreaekven = "{ResLocalizer.LocalizedResourceTradingMenuSlBreaekven}";
    public const string LocalizedResourceTradingMenuSlBreaekvenCount = "{ResLocalizer.LocalizedResourceTradingMenuSlBreaekvenCount}";
    public const string LocalizedResourceTsBuySellAll = "{ResLocalizer.LocalizedResourceTsBuySellAll}";
    public static class LocalizedResourcesPluginsTradingToolsKit
    {
        public const string ShowOrders = "{ResLocalizer.LocalizedResourcesPluginsTradingToolsKit.ShowOrders}";
        public const string ShowTrades = "{ResLocalizer.LocalizedResourcesPluginsTradingToolsKit.ShowTrades}";
    }
}
