using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;

namespace 낙
{
    // The alert monitors' base as the AlertsManager and SimpleAlertMonitor call it (defined nowhere in the sources).
    // Its twin AlertMonitors.AlertMonitorBase holds the logic (conditions, actions, settings, factory); this joins
    // the callers' names to it.
    internal abstract class AlertMonitor : AlertMonitors.AlertMonitorBase
    {
        /// <summary>Creates the monitor of that kind (AlertMonitorBase.Create).</summary>
        internal static AlertMonitor CreateMonitor(AlertMonitorType type) => (AlertMonitor)Create(type);

        /// <summary>Restores a saved monitor (AlertMonitorBase.Create); null when the settings carry no type.</summary>
        internal static AlertMonitor CreateMonitor(IList<SettingItem> settings) => (AlertMonitor)Create(settings);

        /// <summary>Applies the parameters the monitor was created or edited with.</summary>
        internal void SetParameters(AlertMonitorParameters parameters, EntityLifecycle lifecycle) => ApplyParameters(parameters, lifecycle);

        /// <summary>The kinds' hook (PriceAlertMonitor_Simple adds its description); the base applies the parameters.</summary>
        internal virtual void ApplyParameters(AlertMonitorParameters parameters, EntityLifecycle lifecycle) => Apply(parameters, lifecycle);
    }
}

namespace TradingPlatform.PresentationLayer.ExpressionAlert.Monitor
{
    // The bases the monitor kinds name (absent from the sources): the simple kinds (price, symbol, account) implement
    // ISimpleAlertMonitor, whose members SimpleAlertMonitor holds; the advanced kind has only the monitor base.
    internal abstract class AlertMonitorBase : 낙.SimpleAlertMonitor
    {
    }

    internal abstract class AdvancedAlertMonitorBase : 낙.AlertMonitor
    {
    }
}
