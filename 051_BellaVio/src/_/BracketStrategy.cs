/*
 * Triggered strategy variant with its own trigger keys and two sub-orders in place of the base
 * nine.
 */
namespace 넌;

using a;

internal class BracketStrategy : TriggeredOcoStrategy {
    protected override string TriggerOrderPopulateKey
        => v.낭낪();

    protected override string TriggerOrderUpdateKey
        => v.낭났();

    public BracketStrategy()
    {
        StrategyKind = 낭.낭넄.날냳;

        orderKeys = new() {
            { v.낭낱(), v.낭냓() },
            { v.낭냷(), v.낭냌() },
        };
    }
}
