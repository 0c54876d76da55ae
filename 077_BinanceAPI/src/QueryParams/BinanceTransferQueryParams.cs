using Refit;

namespace BinanceAPI.QueryParams
{
    /// <summary>
    /// Moves an asset amount in the direction given by Direction; all three values are always sent.
    /// </summary>
    public class BinanceTransferQueryParams : BinanceQueryParams
    {
        [AliasAs("asset")] public string Asset { get; set; }
        [AliasAs("amount")] public decimal Amount { get; set; }
        // 1: spot to margin, 2: margin to spot
        [AliasAs("type")] public int Direction { get; set; }
    }
}
