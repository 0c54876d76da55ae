using BellaVio.API;

namespace BellaVio.Data.Transactions.ParameterBuilders;

/// <summary>The order draft's factories under the Hangul names the trading vendor BellaVioTradingVendor calls them by.</summary>
internal partial class OrderRequestParameters
{
    internal static OrderRequestParameters 낿(string symbolId, string account, double quantity, ValratecOrderSide side, ValratecOrderDuration duration)
        => CreateMarketOrder(symbolId, account, quantity, side, duration);

    internal static OrderRequestParameters 낿(string symbolId, string account, double price, double quantity, ValratecOrderSide side, ValratecOrderDuration duration)
        => CreateLimitOrder(symbolId, account, price, quantity, side, duration);

    internal static OrderRequestParameters 낒(string symbolId, string account, double price, double quantity, ValratecOrderSide side, ValratecOrderDuration duration)
        => CreateStopOrder(symbolId, account, price, quantity, side, duration);

    internal static OrderRequestParameters 낿(string symbolId, string account, double price, double triggerPrice, double quantity, ValratecOrderSide side, ValratecOrderDuration duration)
        => CreateStopLimitOrder(symbolId, account, price, triggerPrice, quantity, side, duration);

    internal static OrderRequestParameters 낭(string symbolId, string account, double trailOffset, double quantity, ValratecOrderSide side, ValratecOrderDuration duration)
        => CreateTrailingStopOrder(symbolId, account, trailOffset, quantity, side, duration);
}
