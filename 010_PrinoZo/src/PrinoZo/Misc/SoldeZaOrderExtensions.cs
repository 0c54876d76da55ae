/*
 * Reads exchange orders, which state a trade as amounts bought and sold in two currencies, in
 * platform terms: symbol, side, price and quantity. The side chooses which currency's amount
 * counts as quantity and which ratio counts as price, so most helpers take a Side. Symbols come
 * from an override map keyed by currency pair.
 */
using Force.Crc32;
using System;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace PrinoZo.Misc;

internal static class SoldeZaOrderExtensions
{
    public static Side GetSide(this SoldeZa.API.Models.Trading.SoldeZaOrder order, string pair)
    {
        // An order that buys the currency the pair starts with is a buy, for example buying BTC on
        // a pair starting with BTC.
        return pair.StartsWith(order.BuyingCurrency) ? Side.Buy : Side.Sell;
    }

    public static string MapToSymbol(this SoldeZa.API.Models.Trading.SoldeZaOrder order, Map<CrossCurrencyPair,string> symbolOverrides)
    {
        var pair = new CrossCurrencyPair(order.BuyingCurrency, order.SellingCurrency);
        // The map is tried in buying/selling order and then reversed, because buy and sell orders
        // name the two currencies in opposite order. The result is null when neither order is
        // mapped.
        if (symbolOverrides.TryGetDirect(pair, out var symbol)) return symbol;
        pair = new CrossCurrencyPair(order.SellingCurrency, order.BuyingCurrency);
        if (symbolOverrides.TryGetDirect(pair, out symbol)) return symbol;
        return null;
    }

    public static string GetQuoteCurrency(this SoldeZa.API.Models.Trading.SoldeZaOrder order, Map<CrossCurrencyPair, string> symbolOverrides)
    {
        var symbol = order.MapToSymbol(symbolOverrides);
        if (string.IsNullOrEmpty(symbol)) return null;
        // The quote currency is whichever of the two currencies the symbol does not start with.
        return symbol.StartsWith(order.BuyingCurrency) ? order.SellingCurrency : order.BuyingCurrency;
    }

    public static double GetPriceByTransactionSide(this SoldeZa.API.Models.Trading.SoldeZaOrder order, Side transactionSide)
    {
        // A market order has no fixed price, so the result is NaN. Otherwise the price is quote
        // per base: buying 2 for 100, or selling 2 for 100, both give 50. A missing quantity also
        // ends as NaN.
        if (order.Type == "market") return double.NaN;
        return (transactionSide == Side.Buy ? order.SellingQuantity / order.BuyingQuantity : order.BuyingQuantity / order.SellingQuantity).NaNToNull();
    }

    public static double GetQuantityBySide(this SoldeZa.API.Models.Trading.SoldeZaOrder order, Side transactionSide)=>
                                                                    (transactionSide == Side.Sell ? order.SellingQuantity : order.BuyingQuantity) ?? 0;

    public static double GetLeavesQuantityBySide(this SoldeZa.API.Models.Trading.SoldeZaOrder order, Side transactionSide) 
    {
        var qty = GetQuantityBySide(order, transactionSide);
        // For example, 5 ordered with 2 closed leaves 3.
        if (order.ClosedQuantity != null) qty -= order.ClosedQuantity.Value;
        return qty;
    }

    public static double GetExecutedQuantityBySide(this SoldeZa.API.Models.Trading.SoldeZaOrder order, Side transactionSide) =>
                                                                (transactionSide == Side.Sell ? order.SoldQuantity : order.BoughtQuantity) ?? 0;

    public static bool IsSupportedOrder(this SoldeZa.API.Models.Trading.SoldeZaOrder order)
    {
        if (order.Platform != SoldeZaConstant.SupportedOrderPlatform) return false;
        return true;
    }

    /// <summary>
    /// Only supported orders with no close time still have quantity left.
    /// </summary>
    public static bool LeavesQuantityAvailable(this SoldeZa.API.Models.Trading.SoldeZaOrder order) =>
                                                                                    order.IsSupportedOrder() && !order.ClosedTime.HasValue;

    /// <summary>
    /// Fills without a price count as NaN and make the average NaN, and an empty Fills sequence
    /// makes Average throw.
    /// </summary>
    public static double GetPrice(this SoldeZa.API.Models.Trading.SoldeZaOrder order) => order.Fills.Average(f => f.Price.NaNToNull());

    public static double? GetStopLoss(this SoldeZa.API.Models.Trading.SoldeZaOrder order)
    {
        // The stop-loss is stored as text in user data, and empty or non-numeric text gives null.
        if (string.IsNullOrEmpty(order?.UserData?.StopLoss)) return null;
        var success = double.TryParse(order.UserData?.StopLoss, NumberStyles.Number, CultureInfo.InvariantCulture, out var value);
        return success ? value : null;
    }

    public static double? GetTakeProfit(this SoldeZa.API.Models.Trading.SoldeZaOrder order)
    {
        if (string.IsNullOrEmpty(order?.UserData?.TakeProfit)) return null;
        var success = double.TryParse(order.UserData?.TakeProfit, NumberStyles.Number, CultureInfo.InvariantCulture, out var value);
        return success ? value : null;
    }

    public static string GetCMEntryOrderId(this SoldeZa.API.Models.Trading.SoldeZaOrder order) => SoldeZaConstant.CMOrderIdPrefix + order.OrderId;

    public static string GetCMExitOrderId(this SoldeZa.API.Models.Trading.SoldeZaOrder order) => SoldeZaConstant.CMExitOrderIdPrefix + order.OrderId;
}
