/*
 * Borrow request parameters plus the inherited timestamp. IsIsolated and Amount cannot be null, so
 * false and zero are still sent.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceBorrowQueryParams : BinanceQueryParams
    {
        [AliasAs("asset")] public string Asset { get; set; }
        [AliasAs("isIsolated")] public bool IsIsolated { get; set; }
        [AliasAs("symbol")] public string Symbol { get; set; }
        [AliasAs("amount")] public decimal Amount { get; set; }
    }
}
