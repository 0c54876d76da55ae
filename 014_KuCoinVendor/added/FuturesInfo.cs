global using IFundingRateInfo = KuCoinVendor.Internal.IFundingInfo;
global using ILeverageInfo = KuCoinVendor.Internal.ILeverageInfo;
// The spot kline row JsonSpotCandleItemConverter fills is the part's FuturesCandle (the same bar).
global using Candle = KuCoinVendor.Futures.FuturesCandle;
// The futures kline that JsonDerivativeCandleItemConverter fills (time, open, high, low, close, volume) is the same bar.
global using FuturesCandle = KuCoinVendor.Futures.FuturesCandle;
// The spot symbol's base and kind are the part's KuCoinSymbol and its kind KuCoinSymbolType.
global using SymbolInfoBase = KuCoinVendor.Futures.KuCoinSymbol;
global using SymbolKind = KuCoinVendor.Api.KuCoinSymbolType;
// An account row's type (main, trade, margin) is the part's AccountKind.
global using AccountType = KuCoinVendor.Internal.AccountKind;
// The order message base FilledOrder names is the part's OrderRequestBase, over the side and type enums of Internal/Declarations.cs.
global using OrderBase = KuCoinVendor.Api.OrderRequestBase;
global using KuCoinOrderSide = KuCoinVendor.Internal.SideCode;
global using KuCoinOrderType = KuCoinVendor.Internal.OrderKind;
// The type and time in force of the part's order replies (src/_/OrderReplyBase.cs, on the order message base OrderRequestBase) under their
// hidden names.
global using 냬냨 = KuCoinVendor.Internal.OrderKind;
global using 냬냉 = KuCoinVendor.Internal.OrderTimeInForce;

namespace KuCoinVendor.Api
{
    /// <summary>The kind of a symbol (FuturesContract decides it from its expiry; SpotSymbol is Spot).</summary>
    internal enum KuCoinSymbolType
    {
        Futures,
        Perpetual,
        Index,
        PremiumIndex,
        Spot
    }
}

namespace KuCoinVendor
{
    /// <summary>
    /// What the part's IAccountSnapshotLoader (Internal/FuturesInterfaces.cs) loads: nothing in the build loads one, so it holds no
    /// members.
    /// </summary>
    internal class AccountSnapshot
    {
    }
}
