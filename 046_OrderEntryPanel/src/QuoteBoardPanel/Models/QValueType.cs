/*
 * Value kinds for the quote board. Undefined is listed first, so it is the default value.
 */
namespace QuoteBoardPanel.Models;

internal enum QValueType
{
    Undefined,
    Open,
    High,
    Low,
    Close,
    Volume,
    Change,
    Bid,
    Ask,
    Last,
    Ticks,
    DeltaHighLow,
    DeltaHighLowTicks,
    DeltaHighLowPercent,
    HighLowRange,
    QuoteAssetVolume,
    OpenInterest,
    FundingRates
}
