/*
 * Extends the shared copy-trading context with bot-level data (name, active dependencies,
 * settings, logger) and a call that records one order's status.
 */
using LocalCopyTradingPanel.BusinessLayer.Logging;
using LocalCopyTradingPanel.Misc;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace LocalCopyTradingPanel.BusinessLayer;

internal interface ICopyTradingBotContext : ICopyTradingContext
{
    public string BotName { get; }
    public IEnumerable<LocalCopyTradingDependency> ActiveDependencies { get; }
    /// <summary>
    /// A HashSet, so each string is stored once, and adding one that is already present returns
    /// false.
    /// </summary>
    public HashSet<string> ExistingOrdersCache { get; }
    public LocalCopyTradingBotSettings Settings { get; }
    public ILocalCopyLogger Logger { get; }
    public void UpdateOrderState(string orderId, OrderStatus status);
}
