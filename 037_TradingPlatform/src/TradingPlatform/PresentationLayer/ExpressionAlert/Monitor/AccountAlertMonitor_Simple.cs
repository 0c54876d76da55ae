/*
 * Alert monitor of type ACCOUNT whose account is the entity the base class reads from the
 * expression container, returned through the account monitor interface.
 */
namespace TradingPlatform.PresentationLayer.ExpressionAlert.Monitor
{
    using BusinessLayer;
    using PresentationLayer.Plugins.Abstractions.CustomActions.AlertMonitors;
    using PresentationLayer.Plugins.Abstractions.CustomActions.Models;
    internal class AccountAlertMonitor_Simple : AdditionalInfoEntity_AlertMonitor<Account>, IAccountAlertMonitor
    {
        public override AlertMonitorType Type => AlertMonitorType.ACCOUNT;
        Account IAccountAlertMonitor.Account => Entity;
    }
}
