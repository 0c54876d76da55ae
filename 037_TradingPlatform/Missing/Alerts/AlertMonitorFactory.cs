using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;

namespace 낙
{
    // The alert monitors' base under its hidden name, as the AlertsManager and SimpleAlertMonitor call it (defined
    // nowhere in the sources). Its readable twin is AlertMonitors.AlertMonitorBase, which holds the logic (conditions,
    // actions, settings, factory); this joins the hidden names to it.
    internal abstract class 낙냵 : AlertMonitors.AlertMonitorBase
    {
        /// <summary>Creates the monitor of that kind (AlertMonitorBase.Create).</summary>
        internal static 낙냵 낿(AlertMonitorType type) => (낙냵)Create(type);

        /// <summary>Restores a saved monitor (AlertMonitorBase.Create); null when the settings carry no type.</summary>
        internal static 낙냵 낿(IList<SettingItem> settings) => (낙냵)Create(settings);

        /// <summary>Applies the parameters the monitor was created or edited with.</summary>
        internal void 낿(AlertMonitorParameters parameters, EntityLifecycle lifecycle) => ApplyParameters(parameters, lifecycle);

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

    internal abstract class AdvancedAlertMonitorBase : 낙.낙냵
    {
    }
}
