// The action keys of the watchlist's button columns (WatchlistPanelButtonAction). Absent from the repository: each
// action's code is the name of the panel it opens (the watchlist gives its button columns "ChartPanel",
// "MarketDepthPanel"… as codes), the two order-entry codes are the literals the button action names, and both open
// the order entry panel.
namespace TradingPlatform.PresentationLayer.Plugins.WatchlistPanel
{
    internal static class ShowOrderEntry
    {
        public const string Key = "SingleOrderEntryPanel";
        public const string buttonBuyKey = "ORDERENTRY_BUY";
        public const string buttonSellKey = "ORDERENTRY_SELL";
    }

    internal static class ShowOrderBook
    {
        public const string buttonNameKey = "MarketDepthPanel";
    }

    internal static class ShowLiveChart
    {
        public const string buttonNameKey = "ChartPanel";
    }

    internal static class ShowPosition
    {
        public const string buttonNameKey = "PositionsPanel";
    }

    internal static class ShowWatchlist
    {
        public const string buttonNameKey = "WatchlistPanel";
    }

    internal static class ShowLog
    {
        public const string buttonNameKey = "EventLogPanel";
    }

    /// <summary>"Open trading": the connections screen.</summary>
    internal static class LoginPanel
    {
        public const string buttonNameKey = "ConnectionScreenPlugin";
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.WatchlistPanel.Localization
{
    /// <summary>Stand-in for the string holder loc the watchlist button action reads (its texts are absent): each member
    /// is a marker made from its name.</summary>
    internal static class loc
    {
        public const string Side = "{loc.Side}";
        public const string tablecolor_green = "{loc.tablecolor_green}";
        public const string tablecolor_red = "{loc.tablecolor_red}";
        public const string warnning = "{loc.warnning}";
    }
}
