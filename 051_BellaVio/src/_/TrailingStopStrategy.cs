/*
 * Single-order strategy that differs only in its StrategyKind value.
 */
namespace 넌;


internal class TrailingStopStrategy : 낭.SingleOrderStrategy {
    public TrailingStopStrategy()
    {
        StrategyKind = 낭.낭넄.날냉;
    }
}
