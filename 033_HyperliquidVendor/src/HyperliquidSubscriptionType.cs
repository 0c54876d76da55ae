/*
 * Names three market data kinds: trades, quotes and level-two depth.
 */
namespace HyperliquidVendor;

public enum HyperliquidSubscriptionType
{
    Trades,
    Quote,
    Level2
}
