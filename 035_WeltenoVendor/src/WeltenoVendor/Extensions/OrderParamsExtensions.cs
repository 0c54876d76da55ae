/*
 * Turns the three order-related objects into one-line, semicolon-separated text of their key
 * fields, and works out the total size of an order line. The two request formatters read fields
 * straight off their objects, while the line formatter relies on GetTotalQuantity below for its
 * quantity.
 */
using System;
using com.prideren.rapi;

namespace WeltenoVendor.Extensions
{
    internal static class OrderParamsExtensions
    {
        public static string Format(this OrderParams orderParams)
        {
            // Account?.AccountId leaves the account slot empty instead of throwing when no account
            // is attached; the same holds in the other two formatters.
            return $"ReqId = {orderParams.Context}; " +
                   $"Acc. = {orderParams.Account?.AccountId}; " +
                   $"Sym. = {orderParams.Symbol}; " +
                   $"Or. type = {orderParams.OrderType}; " +
                   $"Side = {orderParams.BuySellType}; " +
                   $"Qty = {orderParams.Qty}; " +
                   $"Price = {orderParams.Price}; " +
                   $"Tr. price = {orderParams.TriggerPrice}";
        }

        public static string Format(this ModifyOrderParams orderParams)
        {
            // A modify request prints its order number but has no side field, unlike the new-order
            // formatter above.
            return $"ReqId = {orderParams.Context}; " +
                   $"OrderId = {orderParams.OrderNum}; " +
                   $"Acc. = {orderParams.Account?.AccountId}; " +
                   $"Sym. = {orderParams.Symbol}; " +
                   $"Or. type = {orderParams.OrderType}; " +
                   $"Qty = {orderParams.Qty}; " +
                   $"Price = {orderParams.Price}; " +
                   $"Tr. price = {orderParams.TriggerPrice}";
        }

        /// <summary>
        /// Side goes through WeltenoVendor.GetSide, and quantity comes from GetTotalQuantity, not a
        /// single raw field.
        /// </summary>
        public static string Format(this LineInfo lineInfo)
        {
            return $"ReqId = {lineInfo.Context}; " +
                   $"OrderId = {lineInfo.OrderNum}; " +
                   $"Status ={lineInfo.Status}; " +
                   $"Acc. = {lineInfo.Account?.AccountId}; " +
                   $"Sym. = {lineInfo.Symbol}; " +
                   $"Or. type = {lineInfo.OrderType}; " +
                   $"Side = {WeltenoVendor.GetSide(lineInfo.BuySellType)}; " +
                   $"Qty = {lineInfo.GetTotalQuantity()}; " +
                   $"Price = {lineInfo.PriceToFill}; " +
                   $"Tr. price = {lineInfo.TriggerPrice}";
        }

        public static double GetTotalQuantity(this LineInfo lineInfo)
        {
            // The larger of the requested quantity and filled plus unfilled: with QuantityToFill
            // 10, Filled 4, Unfilled 3 the result is 10, and with QuantityToFill 0, Filled 5,
            // Unfilled 2 it is 7.
            return Math.Max(lineInfo.QuantityToFill, lineInfo.Filled + lineInfo.Unfilled);
        }
    }
}
