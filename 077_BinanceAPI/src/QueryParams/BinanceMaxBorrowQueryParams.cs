/*
 * Max-borrow query for an asset, optionally scoped to an isolated symbol.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceMaxBorrowQueryParams : BinanceQueryParams
    {
        [AliasAs("asset")] public string Asset { get; set; }
        
        [AliasAs("isolatedSymbol")] public string IsolatedSymbol { get; set; }

        public override string ToString()
        {
            // Null parts concatenate as empty text: Asset BTC with no symbol gives "Asset: BTC.
            // Symbol: ".
            return "Asset: " + Asset + ". Symbol: " + IsolatedSymbol;
        }
    }
}
