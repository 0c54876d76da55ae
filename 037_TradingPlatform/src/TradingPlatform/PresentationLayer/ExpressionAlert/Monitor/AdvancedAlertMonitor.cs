/*
 * Advanced alert monitor that only adds the ADVANCED type tag to its base.
 */
namespace TradingPlatform.PresentationLayer.ExpressionAlert.Monitor
{
    using PresentationLayer.Plugins.Abstractions.CustomActions.Models;
    internal class AdvancedAlertMonitor : AdvancedAlertMonitorBase
    {
        public override AlertMonitorType Type => AlertMonitorType.ADVANCED;
    }
}
