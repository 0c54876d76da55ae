/*
 * Parameters for placing an OCO pair on one symbol: shared side and quantity, a limit leg with
 * price and optional iceberg size, and a stop leg with trigger price, optional limit price,
 * iceberg size and time in force.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceNewOCOQueryParams : BinanceQueryParams
    {
        [AliasAs("symbol")] public string Symbol { get; set; }
        [AliasAs("listClientOrderId")] public string ListClientOrderId { get; set; }
        [AliasAs("side")] public string Side { get; set; }
        [AliasAs("quantity")] public decimal? Quantity { get; set; }
        [AliasAs("limitClientOrderId")] public string LimitClientOrderId { get; set; }
        /// <summary>
        /// Price and StopPrice are non-nullable, so they are always sent, even as 0 when left
        /// unset.
        /// </summary>
        [AliasAs("price")] public decimal Price { get; set; }
        [AliasAs("limitIcebergQty")] public decimal? LimitIcebergQuantity { get; set; }
        [AliasAs("stopClientOrderId")] public string StopClientOrderId { get; set; }
        [AliasAs("stopPrice")] public decimal StopPrice { get; set; }
        [AliasAs("stopLimitPrice")] public decimal? StopLimitPrice { get; set; }
        [AliasAs("stopIcebergQty")] public decimal? StopIcebergQuantity { get; set; }
        [AliasAs("stopLimitTimeInForce")] public string StopLimitTimeInForce { get; set; }
        [AliasAs("newOrderRespType")] public string ResponseType { get; set; }
    }
}
