/*
 * Strategy that is its own only order: Populate fills its fields from parameters prefixed by 낒냅(),
 * and each event applies directly to it, reporting it when anything changed.
 */
using BellaVio.API.Contracts;
namespace 낭;

using static a.v;

internal class SingleOrderStrategy : OrderStrategy {
    public SingleOrderStrategy() : base()
    {
        StrategyKind = 낭넄.날냦;
    }

    internal override void Populate(낭낓 update)
    {
        OrderStrategy.PopulateOrder(update, 낒냅(), (StrategyOrder)this);
    }

    protected override bool
        TryApplyUpdate(StrategyEvent naut,
           out StrategyOrder order)
    {
        order = ApplyUpdate(naut) ? (StrategyOrder)this : null;
        return order != null;
    }
}
