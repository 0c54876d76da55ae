/*
 * Symbol alert monitor that takes its symbol from the base class's container-backed Entity and
 * returns it as the current symbol.
 */
namespace TradingPlatform.PresentationLayer.ExpressionAlert.Monitor
{
    using BusinessLayer;
    using PresentationLayer.Plugins.Abstractions.CustomActions.AlertMonitors;
    using PresentationLayer.Plugins.Abstractions.CustomActions.Models;
    internal class SymbolAlertMonitor_Simple : AdditionalInfoEntity_AlertMonitor<Symbol>, ISymbolAlertMonitor, ICurrentSymbol
    {
        public override AlertMonitorType Type => AlertMonitorType.SYMBOL;

        Symbol ICurrentSymbol.CurrentSymbol
        {
            get => Entity;
            // Assignments are ignored, so the symbol always comes from the container.
            set { }
        }
    }
}
