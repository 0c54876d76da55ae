/*
 * Declares callback signatures for symbol-scoped, order-book and quote events, enums for balance,
 * trigger, subscription and symbol kinds, and three small contracts: a symbol lookup by id, a
 * channel resolver that returns stream metadata together with its subscription kind, and
 * connection settings. Both lookups follow the Try pattern, so callers check the bool before they
 * read the out values.
 */
using System;

using StreamConnectionManager.Models;

namespace HuobiGlobalFullVendor.API
{
    /// <summary>
    /// Every delegate here declares its type parameter as in, so a handler written for IHuobiSymbol
    /// can be assigned where one for a more derived symbol type is expected.
    /// </summary>
    delegate void HuobiSymbolEventHandler<in TSymbol>(TSymbol symbol, 낣.HuobiKline data) where TSymbol : IHuobiSymbol;
    delegate void HuobiSymbolMessageHandler<in TSymbol>(TSymbol symbol, 낰.HuobiTradeTick message) where TSymbol : IHuobiSymbol;
    /// <summary>
    /// HuobiMessageHandler and HuobiUpdateHandler share one signature but are separate types, so
    /// one becomes the other only by wrapping, and their sender is not constrained to IHuobiSymbol.
    /// </summary>
    delegate void HuobiMessageHandler<in TSender>(TSender sender, HuobiOrderBook message);
    delegate void HuobiQuoteHandler<in TSymbol>(TSymbol symbol, IHuobiQuote quote) where TSymbol : IHuobiSymbol;
    delegate void HuobiUpdateHandler<in TSender>(TSender sender, HuobiOrderBook message);
    delegate void HuobiSymbolUpdateHandler<in TSymbol>(TSymbol symbol, 낣.HuobiKline data) where TSymbol : IHuobiSymbol;
    delegate void HuobiQuoteUpdateHandler<in TSymbol>(TSymbol symbol, IHuobiQuote quote, 낰.HuobiTradeTick message, 낣.낣낿 details) where TSymbol : IHuobiSymbol;

    /// <summary>
    /// These EnumMember strings apply only when a serializer reads them, and this enum carries no
    /// converter attribute, so Json.NET writes it as a number by default.
    /// </summary>
    internal enum HuobiBalanceType
    {
        [System.Runtime.Serialization.EnumMember(Value = "trade")] Trade,
        [System.Runtime.Serialization.EnumMember(Value = "frozen")] Frozen,
        [System.Runtime.Serialization.EnumMember(Value = "loan")] Loan,
        [System.Runtime.Serialization.EnumMember(Value = "interest")] Interest,
        [System.Runtime.Serialization.EnumMember(Value = "lock")] Lock,
        [System.Runtime.Serialization.EnumMember(Value = "bank")] Bank,
    }

    internal enum HuobiTriggerCondition
    {
        [System.Runtime.Serialization.EnumMember(Value = "gte")] GreaterOrEqual,
        [System.Runtime.Serialization.EnumMember(Value = "lte")] LessOrEqual
    }

    /// <summary>
    /// Explicit values keep stored or sent numbers stable if members are reordered.
    /// </summary>
    internal enum HuobiSubscriptionType
    {
        Trade = 0,
        Quote = 1,
        Depth = 2,
        Kline = 3,
        Ticker = 4,
        Account = 5,
    }

    internal enum HuobiSymbolType
    {
        Spot = 0,
        UsdtSwap = 1,
        Futures = 2,
        Swap = 3,
        Options = 4,
    }

    internal interface IHuobiSymbolCache
    {
        bool TryGetSymbol(string symbolId, out IHuobiSymbol symbol);
    }

    internal interface IHuobiStreamResolver
    {
        bool TryGetStream(string channel, out StreamMetadata metadata, out HuobiSubscriptionType subscriptionType);
    }

    internal interface IHuobiConnectionSettings
    {
        string RestEndpoint { get; }
        Uri MarketDataWss { get; }
        Uri TradingWss { get; }
        string ConnectionName { get; }
        bool IsTradingMode { get; }
        string ApiKey { get; }
        string SecretKey { get; }
    }
}
