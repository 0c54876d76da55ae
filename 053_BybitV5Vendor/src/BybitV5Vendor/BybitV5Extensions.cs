/*
 * Extension methods that convert between platform types and Bybit API types in both directions:
 * symbol, option, side, order-status and time-in-force enums, period lookups through the
 * BybitV5Definitions tables, order-type ids built from an order's type and stop type, and
 * position-mode and position-index values. Several converters throw ArgumentException for a value
 * they cannot map, while ToSymbolType, Opposite, ToOrderStatus and the position helpers return a
 * default instead. ToBybitTimeInForce compares its order-type string with the same BybitV5Keys ids
 * that GetOrderTypeId returns.
 */
using TradingPlatform.BusinessLayer;

namespace BybitV5Vendor;

internal static class BybitV5Extensions
{
    #region Primitive
    /// <summary>
    /// DateTime equality compares ticks only, so an epoch value with Local or Unspecified kind also
    /// counts as the default.
    /// </summary>
    public static bool IsUnixDefault(this DateTime s) => s == BybitV5Definitions.UnixDefaultTime;
    #endregion

    #region Bybit
    /// <summary>
    /// Perpetual contracts map to Future and dated futures map to CryptoFuture; any unlisted type
    /// falls back to Crypto instead of throwing.
    /// </summary>
    public static SymbolType ToSymbolType(this BybitV5API.API.BybitSymbolType s)
    {
        switch (s)
        {
            case BybitV5API.API.BybitSymbolType.Spot: return SymbolType.Crypto;
            case BybitV5API.API.BybitSymbolType.Perpetual: return SymbolType.Future;
            case BybitV5API.API.BybitSymbolType.Futures: return SymbolType.CryptoFuture;
            case BybitV5API.API.BybitSymbolType.Option: return SymbolType.Option;
            case BybitV5API.API.BybitSymbolType.Index: return SymbolType.Synthetic;
            default: return SymbolType.Crypto;
        }
    }

    public static OptionType ToOptionType(this BybitV5API.API.BybitOptionType s)
    {
        switch (s)
        {
            case BybitV5API.API.BybitOptionType.Call: return OptionType.Call;
            case BybitV5API.API.BybitOptionType.Put: return OptionType.Put;
            default: throw new ArgumentException($"Unsupported option type: {s}");
        }
    }

    public static BybitV5API.API.BybitCandlePeriod ToBybitCandlePeriod(this Period s)
    {
        return BybitV5Definitions.SupportedPeriods.TryGetDirect(s, out var result)
            ? result
            : throw new ArgumentException($"Unsupported candle period: {s}");
    }

    /// <summary>
    /// The non-throwing counterpart of ToBybitCandlePeriod: for MIN1 it returns false because the
    /// open-interest table starts at MIN5.
    /// </summary>
    public static bool TryGetBybitOpenInterestPeriod(this Period s, out BybitV5API.API.BybitOpenInterestPeriod t)
    {
        return BybitV5Definitions.SupportedOpenInterestPeriods.TryGetDirect(s, out t);
    }

    public static AggressorFlag ToAggressorFlag(this BybitV5API.API.BybitSide s)
    {
        return s switch
        {
            BybitV5API.API.BybitSide.Buy => AggressorFlag.BuyAgressorFlag,
            BybitV5API.API.BybitSide.Sell => AggressorFlag.SellAgressorFlag,
            _ => throw new ArgumentException($"Unsupported aggressor flag: {s}"),
        };
    }

    public static Side ToSide(this BybitV5API.API.BybitSide s)
    {
        return s switch
        {
            BybitV5API.API.BybitSide.Buy => Side.Buy,
            BybitV5API.API.BybitSide.Sell => Side.Sell,
            _ => throw new ArgumentException($"Unsupported side: {s}")
        };
    }

    /// <summary>
    /// Returns None for any value other than Buy or Sell, so None maps to itself.
    /// </summary>
    public static BybitV5API.API.BybitSide Opposite(this BybitV5API.API.BybitSide s)
    {
        return s switch
        {
            BybitV5API.API.BybitSide.Buy => BybitV5API.API.BybitSide.Sell,
            BybitV5API.API.BybitSide.Sell => BybitV5API.API.BybitSide.Buy,
            _ => BybitV5API.API.BybitSide.None
        };
    }

    /// <summary>
    /// Returns null when the order type is missing or is neither Market nor Limit. Market orders
    /// are refined by their stop type; for example Market with PartialStopLoss gives
    /// TpslMarketOrderType, and Market with no stop type gives MarketOrderType. Limit orders only
    /// distinguish the two TP/SL stop types, so a Limit order with StopLoss still maps to
    /// LimitOrderType.
    /// </summary>
    public static string GetOrderTypeId(this BybitV5API.API.Models.IBybitOrderBased s)
    {
        if (s.OrderType is not BybitV5API.API.BybitOrderType orderType)
            return null;

        switch (orderType)
        {
            case BybitV5API.API.BybitOrderType.Market:
                return s.StopOrderType is BybitV5API.API.BybitStopOrderType type
                    ? type switch
                    {
                        BybitV5API.API.BybitStopOrderType.StopLoss or BybitV5API.API.BybitStopOrderType.TrailingStop => BybitV5Keys.StopLossMarketOrderType,
                        BybitV5API.API.BybitStopOrderType.Stop => BybitV5Keys.StopMarketOrderType,
                        BybitV5API.API.BybitStopOrderType.TakeProfit or BybitV5API.API.BybitStopOrderType.PartialTakeProfit => BybitV5Keys.TakeProfitMarketOrderType,
                        BybitV5API.API.BybitStopOrderType.PartialStopLoss or BybitV5API.API.BybitStopOrderType.SpotTpSlOrder => BybitV5Keys.TpslMarketOrderType,
                        _ => BybitV5Keys.MarketOrderType,
                    }
                    : BybitV5Keys.MarketOrderType;
            case BybitV5API.API.BybitOrderType.Limit:
                // A null stop type fails this pattern and yields the plain limit id.
                return s.StopOrderType is BybitV5API.API.BybitStopOrderType.PartialStopLoss or BybitV5API.API.BybitStopOrderType.SpotTpSlOrder
                    ? BybitV5Keys.TpslLimitOrderType
                    : BybitV5Keys.LimitOrderType;
        }
        return null;
    }

    /// <summary>
    /// Untriggered and Triggered conditional orders both count as Opened, Active counts as
    /// PartiallyFilled, and PartiallyFilledCanceled counts as Cancelled even though part of it
    /// filled; any other status becomes None.
    /// </summary>
    public static OrderStatus ToOrderStatus(this BybitV5API.API.BybitOrderStatus s)
    {
        switch (s)
        {
            case BybitV5API.API.BybitOrderStatus.Created:
            case BybitV5API.API.BybitOrderStatus.New:
            case BybitV5API.API.BybitOrderStatus.Untriggered:
            case BybitV5API.API.BybitOrderStatus.Triggered:
                return OrderStatus.Opened;
            case BybitV5API.API.BybitOrderStatus.Rejected:
                return OrderStatus.Rejected;
            case BybitV5API.API.BybitOrderStatus.PartiallyFilled:
            case BybitV5API.API.BybitOrderStatus.Active:
                return OrderStatus.PartiallyFilled;
            case BybitV5API.API.BybitOrderStatus.Filled:
                return OrderStatus.Filled;
            case BybitV5API.API.BybitOrderStatus.Cancelled:
            case BybitV5API.API.BybitOrderStatus.PartiallyFilledCanceled:
            case BybitV5API.API.BybitOrderStatus.Deactivated:
                return OrderStatus.Cancelled;
            default:
                return OrderStatus.None;
        }
    }

    /// <summary>
    /// PostOnly collapses to GoodTillCancel; ToBybitTimeInForce gets PostOnly back only through its
    /// boolean argument.
    /// </summary>
    public static TimeInForce ToTimeInForce(this BybitV5API.API.BybitTimeInForce s)
    {
        switch (s)
        {
            case BybitV5API.API.BybitTimeInForce.GTC:
            case BybitV5API.API.BybitTimeInForce.PostOnly:
                return TimeInForce.GoodTillCancel;
            case BybitV5API.API.BybitTimeInForce.IOC:
                return TimeInForce.ImmediateOrCancel;
            case BybitV5API.API.BybitTimeInForce.FOK:
                return TimeInForce.FillOrKill;
            default:
                throw new ArgumentException($"Unsupported order duration: {s}");
        }
    }

    /// <summary>
    /// Produces "coin (category)" with the category's enum-member text lower-cased; for example
    /// coin USDT with member text "Spot" gives "USDT (spot)".
    /// </summary>
    public static string GetTitle(this BybitV5API.API.Models.BybitWalletCoinBalance s)
    {
        return new System.Text.StringBuilder()
           .Append(s.Coin).Append(' ')
           .Append('(').Append(TradingPlatform.BusinessLayer.Utils.EnumExtensions.GetEnumMember(s.Category).ToLower()).Append(')')
           .ToString();
    }

    public static BybitV5API.API.BybitSide ToBybitSide(this Side s)
    {
        return s switch
        {
            Side.Buy => BybitV5API.API.BybitSide.Buy,
            Side.Sell => BybitV5API.API.BybitSide.Sell,
            _ => throw new ArgumentException($"Unsupported order side: {s}")
        };
    }

    /// <summary>
    /// When u is true the result is always PostOnly, whatever s and t are. With Default, only the
    /// plain market and TP/SL market ids get FOK; every other id, including stop-loss, stop and
    /// take-profit market ids, gets GTC.
    /// </summary>
    public static BybitV5API.API.BybitTimeInForce ToBybitTimeInForce(this TimeInForce s, string t, bool u = false)
    {
        if (u)
            return BybitV5API.API.BybitTimeInForce.PostOnly;

        switch (s)
        {
            case TimeInForce.Default:
                return t == BybitV5Keys.MarketOrderType || t == BybitV5Keys.TpslMarketOrderType ? BybitV5API.API.BybitTimeInForce.FOK : BybitV5API.API.BybitTimeInForce.GTC;
            case TimeInForce.FillOrKill:
                return BybitV5API.API.BybitTimeInForce.FOK;
            case TimeInForce.GoodTillCancel:
                return BybitV5API.API.BybitTimeInForce.GTC;
            case TimeInForce.ImmediateOrCancel:
                return BybitV5API.API.BybitTimeInForce.IOC;
            default:
                throw new ArgumentException($"Unsupported order duration: {s}");
        }
    }

    /// <summary>
    /// Compares the symbol's last price with the trigger: last 100 and trigger 95 gives Fall, while
    /// equal prices such as 95 and 95 give Raise.
    /// </summary>
    public static BybitV5API.API.BybitTriggerDirection GetTriggerDirection(this OrderRequestParameters s) => s.Symbol.Last > s.TriggerPrice
            ? BybitV5API.API.BybitTriggerDirection.Fall
            : BybitV5API.API.BybitTriggerDirection.Raise;

    /// <summary>
    /// Both hedge-side indexes map to Hedge; a null or unlisted index gives null, which
    /// ToNettingType turns into Manual.
    /// </summary>
    public static BybitV5API.API.BybitPositionMode? ToPositionMode(this BybitV5API.API.BybitPositionIdx? s) => s switch
    {
        BybitV5API.API.BybitPositionIdx.OneWay => BybitV5API.API.BybitPositionMode.OneWay,
        BybitV5API.API.BybitPositionIdx.BuySide or BybitV5API.API.BybitPositionIdx.SellSide => BybitV5API.API.BybitPositionMode.Hedge,
        _ => null,
    };

    /// <summary>
    /// Returns an empty string rather than null for a null or unlisted index.
    /// </summary>
    public static string GetPositionIdxName(this BybitV5API.API.BybitPositionIdx? s) => s switch
    {
        BybitV5API.API.BybitPositionIdx.OneWay => BybitV5Keys.OneWayPositionIdx,
        BybitV5API.API.BybitPositionIdx.BuySide => BybitV5Keys.BuyPositionIdx,
        BybitV5API.API.BybitPositionIdx.SellSide => BybitV5Keys.SellPositionIdx,
        _ => string.Empty,
    };
    #endregion

    #region Others
    /// <summary>
    /// Uses the decimal count of the step t: t 0.01 gives 2, so 1.23456 becomes 1.23. Math.Round
    /// here rounds midpoints to even, so 0.125 becomes 0.12. When the precision does not match int,
    /// s is returned unrounded.
    /// </summary>
    public static double RoundToPrecision(this double s, double t) => TradingPlatform.BusinessLayer.Utils.CoreMath.GetValuePrecision((decimal)t) is int v ? Math.Round(s, v) : s;

    /// <summary>
    /// True only when the account's additional info holds an item under AccountTypeKey whose value
    /// differs from the Regular description; a null account, null info or a missing item gives
    /// false.
    /// </summary>
    internal static bool IsNotRegularApiKeyAccount(this Account s) => s?.AdditionalInfo?.TryGetItem(BybitV5Keys.AccountTypeKey, out var t) == true && !(t as TradingPlatform.BusinessLayer.AdditionalInfoItem).Value.Equals(TradingPlatform.BusinessLayer.Utils.EnumExtensions.GetDescription(BybitV5API.API.BybitApiKeyAccountType.Regular));

    internal static NettingType ToNettingType(this BybitV5API.API.BybitPositionMode? s) => s switch
    {
        BybitV5API.API.BybitPositionMode.OneWay => NettingType.OneWay,
        BybitV5API.API.BybitPositionMode.Hedge => NettingType.Hedge,
        _ => NettingType.Manual,
    };
    #endregion
}
