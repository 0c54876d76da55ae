// Missing from the part: the predefined equity exchanges that the vendor names by MIC (written from its callers:
// XNAS, whose code the vendor's own comment gives as "Q", and EDGX).
using DxFeedVendor.API.Models;

namespace DxFeedVendor
{
    internal static class DxFeedConst
    {
        internal static readonly IReadOnlyDictionary<string, DxFeedExchange> PredefinedEquitiesExchanges = new Dictionary<string, DxFeedExchange>
        {
            ["XNAS"] = new DxFeedExchange { Code = 'Q', MIC = "XNAS", Description = "NASDAQ" },
            ["EDGX"] = new DxFeedExchange { Code = 'K', MIC = "EDGX", Description = "Cboe EDGX" },
        };
    }
}
