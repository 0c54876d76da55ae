/*
 * Shared shape of any copy-trading context: an active flag, a connection and a connection id
 * string, an account, a symbol mapper, string-keyed order states, and a check for whether a
 * trading object belongs to this context.
 */
using LocalCopyTradingPanel.BusinessLayer.SymbolsMapping;
using LocalCopyTradingPanel.BusinessLayer.Synchronization;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace LocalCopyTradingPanel.BusinessLayer;

internal interface ICopyTradingContext
{
    public bool IsActive { get; }
    public string ConnectionId { get; }
    public Connection Connection { get; }
    public Account Account { get; }
    public bool IsRelatedTradingObject(ITradingObject tradingObject);
    public ICopyTradingSymbolsMapper SymbolsMapper { get; }
    public IDictionary<string, OrderState> OrderStates { get; }
}
