namespace KrakenAPI
{
    /// <summary>
    /// Field names and values of the exchange's public REST replies that the converters read (as the exchange's
    /// public API documentation names them).
    /// </summary>
    internal static class SignalCoreKrakenApi
    {
        public const string BidsKey = "bids";
        public const string AsksKey = "asks";
        public const string LastKeyFieldName = "last";

        public const string TickerAskKey = "a";
        public const string TickerBidKey = "b";
        public const string TickerLastTradeKey = "c";
        public const string TickerVolumeKey = "v";
        public const string TickerVwapKey = "p";
        public const string TickerTradesKey = "t";
        public const string TickerLowKey = "l";
        public const string TickerHighKey = "h";
        public const string TickerOpenKey = "o";

        public const string OrderSideBuyKeyFieldValue = "b";
        public const string OrderTypeMarketKeyFieldValue = "m";
    }
}
