// Stand-in for the ForexConnect .NET API (fxcore2): its enumerations, with the members 073_FXCMVendor names.
namespace fxcore2
{
    public enum O2GSessionStatusCode { Disconnected, Connecting, TradingSessionRequested, Connected, Reconnecting, Disconnecting, SessionLost, PriceSessionReconnecting, Unknown }

    public enum O2GTableType { Offers, Accounts, Orders, Trades, ClosedTrades, Messages, Summary, TableUnknown }

    public enum O2GTableUpdateType { Insert, Update, Delete, UpdateUnknown }

    public enum O2GInstrumentType { Forex, Indices, Commodity, Treasury, Bullion, Shares, FXIndex, CFDShares, Crypto, Unknown }

    public enum O2GTimeframeUnit { Tick, Min, Hour, Day, Week, Month, Year }

    public enum O2GCandleOpenPriceMode { PreviousClose, FirstTick }

    public enum O2GRequestParamsEnum
    {
        Command, AccountID, OfferID, OrderID, TradeID, Amount, BuySell, Rate, OrderType, TimeInForce, ExpireDate,
        CustomID, PegTypeStop, SubscriptionStatus,
    }
}
