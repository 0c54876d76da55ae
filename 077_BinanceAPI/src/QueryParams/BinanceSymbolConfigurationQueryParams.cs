/*
 * Query for a single symbol's configuration, plus the inherited timestamp.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceSymbolConfigurationQueryParams : BinanceQueryParams
    {
        [AliasAs("symbol")] public string Symbol { get; set; }
    }
}
