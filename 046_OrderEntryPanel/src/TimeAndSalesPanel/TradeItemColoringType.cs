/*
 * Lists trade coloring categories relative to ask, bid and spread, plus quotes.
 */
namespace TimeAndSalesPanel;

public enum TradeItemColoringType
{
    AboveAsk,

    AtAsk,

    AtBid,

    BelowBid,

    BetweenSpread,

    Quotes
}
