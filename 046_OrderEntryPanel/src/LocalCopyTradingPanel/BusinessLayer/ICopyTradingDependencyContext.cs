/*
 * Adds a quantity mode and multiplier, the owning bot context and a collection of linked orders to
 * the shared context.
 */
using LocalCopyTradingPanel.BusinessLayer.Synchronization;

namespace LocalCopyTradingPanel.BusinessLayer;

internal interface ICopyTradingDependencyContext : ICopyTradingContext
{
    public LocalCopyTradingQuantityMode QuantityMode { get; }
    public double QuantityMultiplier { get; }
    public ICopyTradingBotContext ParentContext { get; }
    public LinksCollection LinkedOrders { get; }
}
