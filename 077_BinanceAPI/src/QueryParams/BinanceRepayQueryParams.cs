/*
 * Repay request parameters; IsIsolated and Amount are non-nullable and always sent.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceRepayQueryParams : BinanceQueryParams
    {
        [AliasAs("asset")] public string Asset { get; set; }
        [AliasAs("isIsolated")] public bool IsIsolated { get; set; }
        [AliasAs("symbol")] public string Symbol { get; set; }
        [AliasAs("amount")] public decimal Amount { get; set; }
    }
}
