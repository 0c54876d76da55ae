using System;
using System.Collections.Generic;
using BellaVio.API;

// Hangul names that the part's files use namespace-qualified (so an alias can't stand for them): each is the
// part's own clear-named class or interface under its obfuscated name, joined here by deriving from it.

namespace 넌
{
    /// <summary>A search hit or exchange symbol (the part's ExchangeSymbol).</summary>
    internal class 넌냶 : BellaVio.API.Symbols.ExchangeSymbol { }

    /// <summary>A futures contract (the part's FuturesSymbol).</summary>
    internal class 넌냤 : BellaVio.API.Symbols.FuturesSymbol { }

    /// <summary>A futures spread (the part's FutureSpreadSymbol).</summary>
    internal class 넌냕 : BellaVio.API.Symbols.FutureSpreadSymbol { }

    /// <summary>An option of a chain (the part's OptionSymbol).</summary>
    internal class 넌냀 : BellaVio.API.Symbols.OptionSymbol, 낭.낭냒 { }
}

namespace 낭
{
    /// <summary>A security definition (the part's SymbolDefinition).</summary>
    internal class 낭넃 : BellaVio.Data.SymbolDefinition, 낭낕 { }

    /// <summary>Underlier and group of an option (the part's IUnderlierInfo).</summary>
    internal interface 낭낕 : global::BellaVio.Contracts.IUnderlierInfo { }

    /// <summary>An option's symbol info (the part's IOptionSymbolInfo).</summary>
    internal interface 낭냒 : global::BellaVio.Contracts.IOptionSymbolInfo, 낭낕 { }

    /// <summary>The replies of one request (the part's ResponseSet).</summary>
    internal class 낭낦<T> : ResponseSet<T> where T : ResponseMessage, new()
    {
        public 낭낦(IList<T> messages) : base(messages) { }

        public 낭낦(string error) : base(error) { }
    }

    /// <summary>The reply helpers (the part's BellaVio.Internal.ResponseExtensions) under their Hangul name.</summary>
    internal static class 낭냮
    {
        internal static DateTime 낿(long? milliseconds) => BellaVio.Internal.ResponseExtensions.ToDateTime(milliseconds);

        /// <summary>A number as the order requests send it (invariant culture, shortest round-trip form).</summary>
        internal static string 낿(double value) => value.ToString("R", System.Globalization.CultureInfo.InvariantCulture);

        internal static IList<TResult> 낿<TMessage, TResult>(낭낦<TMessage> response, Func<TMessage, IEnumerable<TResult>> selector) where TMessage : ResponseMessage, new()
            => BellaVio.Internal.ResponseExtensions.Collect(response, selector);
    }
}

namespace BellaVio.Contracts
{
    /// <summary>A trade of the market-data stream (the part's TradeRecord).</summary>
    internal class 낭넊 : global::BellaVio.Data.TradeRecord { }

    /// <summary>A quote/statistics update of the market-data stream (the part's ValratecMarketPriceModel).</summary>
    internal class 낭낫 : global::BellaVio.Models.ValratecMarketPriceModel, IQuote { }
}

namespace BellaVio.API.Contracts
{
    /// <summary>A symbol definition's identity (the part's ISymbolInfo).</summary>
    internal interface ISymbolDefinition : global::BellaVio.Contracts.ISymbolInfo { }

    /// <summary>An option definition (the part's IOptionSymbolInfo).</summary>
    internal interface IOptionDefinition : global::BellaVio.Contracts.IOptionSymbolInfo { }

    /// <summary>A derivative's underlier (the part's IUnderlierInfo).</summary>
    internal interface IDerivativeDefinition : global::BellaVio.Contracts.IUnderlierInfo { }
}

namespace 낒
{
    /// <summary>Trade handler (the part's SymbolEventHandler) under its Hangul name.</summary>
    internal delegate void 낒낮(string symbolId, BellaVio.Contracts.낭넊 trade);

    /// <summary>Statistics handler (the part's SymbolUpdateHandler) under its Hangul name.</summary>
    internal delegate void 낒낞(string symbolId, BellaVio.Contracts.낭낫 update, bool isSnapshot);

    /// <summary>The conversions (the part's ConversionExtensions) under their Hangul name.</summary>
    internal static class 낒냅
    {
        internal static TradingPlatform.BusinessLayer.SymbolType 낿(ValratecSymbolType symbolType) => symbolType.ToSymbolType();
        internal static TradingPlatform.BusinessLayer.OptionType 낿(ValratecOptionType? optionType) => optionType.ToOptionType();
        internal static TradingPlatform.BusinessLayer.AggressorFlag 낿(ValratecSide? side) => side.ToAggressorFlag();
        internal static TradingPlatform.BusinessLayer.QuotePriceType 낿(ValratecDepthLevelSide? side) => side.ToQuotePriceType();
        internal static ValratecHistoryPeriod 낿(TradingPlatform.BusinessLayer.BasePeriod period) => period.ToHistoryPeriod();
        internal static string 낿(낭.낭낕 position) => position.ToGroupKey();
        internal static List<TradingPlatform.BusinessLayer.VariableTick> 낿(낭.낭넃 contract) => contract.ToVariableTicks();
        internal static string 낿(ValratecOrderType? orderType) => orderType.ToOrderTypeName();
        internal static string 낿(낭.StrategyOrder order) => order.ToOrderTypeName();
        internal static TradingPlatform.BusinessLayer.OrderStatus 낿(ValratecOrderStatus? status) => status.ToOrderStatus();
        internal static string 낿(ValratecOrderStatus status) => status.ToDisplayString();
        internal static TradingPlatform.BusinessLayer.Side 낿(ValratecOrderSide? side) => side.ToSide();
        internal static ValratecOrderSide 낒(TradingPlatform.BusinessLayer.Side side) => side.ToOrderSide();
        internal static TradingPlatform.BusinessLayer.Side 낿(TradingPlatform.BusinessLayer.Side side) => side.Opposite();
        internal static ValratecOrderDuration 낿(TradingPlatform.BusinessLayer.TimeInForce timeInForce) => timeInForce.ToOrderDuration();
        internal static TradingPlatform.BusinessLayer.TimeInForce 낿(ValratecOrderDuration? duration) => duration.ToTimeInForce();
        internal static bool 낿(IList<TradingPlatform.BusinessLayer.SlTpHolder> current, IList<TradingPlatform.BusinessLayer.SlTpHolder> other) => current.HasTrailingChanges(other);
        internal static double? 낿(this string text) => text.ToNullableDouble();
        internal static T 낿<T>(this string text, T defaultValue) where T : struct => text.ParseOrDefault(defaultValue);
    }

    /// <summary>
    /// The exchanges and their futures groups that GetSymbols lists. The table's data is not in the repository; it
    /// starts empty and is filled by whoever runs the vendor.
    /// </summary>
    internal static class 낒넍
    {
        internal static IDictionary<string, string[]> 냘낞 = new Dictionary<string, string[]>();
    }
}
