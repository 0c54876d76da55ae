using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WooXVendor.Models;
using WooXVendor.Models.Private;

namespace WooXVendor.API
{
    /// <summary>The trading vendor's conversions between the platform's and the exchange's values (written from its calls).</summary>
    internal static class WooXHelper
    {
        private const string LeverageSuffix = "x";

        internal static string FormatLeverage(double leverage) => leverage.ToString(CultureInfo.InvariantCulture) + LeverageSuffix;

        internal static bool TryParseLeverage(string text, out double leverage)
        {
            leverage = 0;
            if (string.IsNullOrEmpty(text))
                return false;
            if (text.EndsWith(LeverageSuffix, StringComparison.Ordinal))
                text = text.Substring(0, text.Length - LeverageSuffix.Length);
            return double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out leverage) && leverage > 0;
        }

        internal static string GetOrderTypeId(WooXOrderType? type) => type switch
        {
            WooXOrderType.Market => WooXStrings.MarketOrderType(),
            _ => WooXStrings.LimitOrderType()
        };

        /// <summary>An algo order's type: a stop with a price is a stop-limit, a take-profit is a limit, a trailing stop is one.</summary>
        internal static string GetOrderTypeId(WooXAlgoOrderItem order) => order.AlgoType switch
        {
            WooXAlgoOrderType.Trailing => WooXStrings.TrailingStopOrderType(),
            WooXAlgoOrderType.TakeProfit => WooXStrings.LimitOrderType(),
            WooXAlgoOrderType.StopLoss => WooXStrings.StopOrderType(),
            WooXAlgoOrderType.Stop => order.Type == WooXOrderType.Market ? WooXStrings.StopOrderType() : WooXStrings.StopLimitOrderType(),
            _ => GetOrderTypeId(order.Type)
        };

        internal static TimeInForce GetTimeInForce(IWooXOrder order) => order.Type switch
        {
            WooXOrderType.ImmediateOrCancel => TimeInForce.IOC,
            WooXOrderType.FillOrKill => TimeInForce.FOK,
            _ => TimeInForce.GTC
        };

        internal static WooXOrderType ToWooXOrderType(TimeInForce timeInForce, bool postOnly)
        {
            if (postOnly)
                return WooXOrderType.PostOnly;
            return timeInForce switch
            {
                TimeInForce.IOC => WooXOrderType.ImmediateOrCancel,
                TimeInForce.FOK => WooXOrderType.FillOrKill,
                _ => WooXOrderType.Limit
            };
        }

        internal static Side Invert(Side side) => side == Side.Buy ? Side.Sell : Side.Buy;

        internal static Side ToSide(WooXSide side) => side == WooXSide.BUY ? Side.Buy : Side.Sell;

        internal static WooXSide ToWooXSide(Side side) => side == Side.Buy ? WooXSide.BUY : WooXSide.SELL;

        internal static WooXPositionSide? ToPositionSide(WooXSide? side)
            => side == null ? null : side == WooXSide.BUY ? WooXPositionSide.Long : WooXPositionSide.Short;

        internal static WooXPositionSide? Opposite(WooXPositionSide? side) => side switch
        {
            WooXPositionSide.Long => WooXPositionSide.Short,
            WooXPositionSide.Short => WooXPositionSide.Long,
            _ => side
        };

        internal static OrderStatus ToOrderStatus(WooXOrderStatus status) => status switch
        {
            WooXOrderStatus.New or WooXOrderStatus.Replaced or WooXOrderStatus.Incomplete => OrderStatus.Opened,
            WooXOrderStatus.PartialFilled => OrderStatus.PartiallyFilled,
            WooXOrderStatus.Filled or WooXOrderStatus.Completed => OrderStatus.Filled,
            WooXOrderStatus.Cancelled => OrderStatus.Cancelled,
            WooXOrderStatus.Rejected => OrderStatus.Refused,
            _ => OrderStatus.Unspecified
        };

        /// <summary>A value the exchange leaves unset (none, NaN, or 0 where 0 isn't allowed) is null.</summary>
        internal static double? Normalize(double? value, bool allowZero)
        {
            if (!value.HasValue || double.IsNaN(value.Value) || (!allowZero && value.Value == 0))
                return null;
            return value;
        }

        /// <summary>A position's take-profit is a limit order on the position, its stop-loss a stop order.</summary>
        internal static bool IsTakeProfit(MessageOpenOrder order) => order.PositionId != null && order.OrderTypeId == WooXStrings.LimitOrderType();

        internal static bool IsStopLoss(MessageOpenOrder order) => order.PositionId != null && order.OrderTypeId == WooXStrings.StopOrderType();

        internal static bool IsTakeProfit(PlaceOrderRequestParameters parameters) => parameters.OrderTypeId == WooXStrings.LimitOrderType();

        internal static bool IsStopLoss(PlaceOrderRequestParameters parameters) => parameters.OrderTypeId == WooXStrings.StopOrderType();

        internal static bool TryGetAdditionalInfo<T>(MessageOpenOrder order, string id, out T value)
        {
            var item = order.AdditionalInfoItems?.FirstOrDefault(i => i.Id == id);
            if (item?.Value is T typed)
            {
                value = typed;
                return true;
            }
            value = default;
            return false;
        }
    }

    /// <summary>The selectors of the account's settings (enum descriptions, allowed leverages).</summary>
    internal static class WooXSettingsHelper
    {
        // the leverages the part's API/Common/WooXUtility offers (that file, of another generation, is not built)
        private static readonly double[] SpotLeverages = { 3, 4, 5 };
        private static readonly double[] FuturesLeverages = { 1, 2, 3, 4, 5, 10, 15, 20 };

        internal static IList<string> GetAllowedFormattedSpotLeverage => SpotLeverages.Select(WooXHelper.FormatLeverage).ToList();

        internal static IList<string> GetAllowedFormattedFuturesLeverage => FuturesLeverages.Select(WooXHelper.FormatLeverage).ToList();

        internal static bool TryGetDescriptions<T>(out List<string> descriptions) where T : struct, Enum
        {
            descriptions = Enum.GetValues<T>().Select(v => ((Enum)(object)v).GetDescription()).Where(d => !string.IsNullOrEmpty(d)).Distinct().ToList();
            return descriptions.Count > 0;
        }
    }

    /// <summary>The position ids (the symbol, with a side suffix in hedge mode), as the position models build them.</summary>
    internal static class WooXPositionIdHelper
    {
        internal static string Build(string symbol, WooXPositionSide? side) => WooXPositionBase.BuildId(symbol, side);
    }

    /// <summary>Enum parsing of the selectors' texts (descriptions).</summary>
    internal static class WooXParseExtensions
    {
        internal static bool TryParseDescription<T>(this string text, out T value) where T : struct, Enum
            => text.TryParseEnum<T, DescriptionAttribute>(a => a.Description, out value);

        internal static bool TryParseEnum<T, TAttribute>(this string text, Func<TAttribute, string> selector, out T value)
            where T : struct, Enum where TAttribute : Attribute
        {
            foreach (var member in typeof(T).GetFields(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static))
            {
                var attribute = (TAttribute)Attribute.GetCustomAttribute(member, typeof(TAttribute));
                if (attribute != null && selector(attribute) == text)
                {
                    value = (T)member.GetValue(null);
                    return true;
                }
            }
            value = default;
            return false;
        }
    }
}
