// The bases of the part's REST/stream models Spot/BestQuote and Spot/MarketStats (absent from the first commit).
// Nothing reads a model through its base, so they carry no members.
namespace KuCoinVendor.Common
{
    internal abstract class QuoteBase
    {
    }

    internal abstract class DailyStatsBase
    {
    }
}
