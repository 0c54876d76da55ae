/*
 * Keeps alert monitors in a dictionary keyed by UniqueId, guarded by one lock, and raises Updated
 * with a Created, Updated or Deleted lifecycle after each create, edit or delete. Each stored
 * monitor's own Updated event is subscribed, so a monitor that has executed and whose
 * after-execution action is Delete removes itself through Delete. Enumeration walks a copy taken
 * under the lock. The Settings property writes out the auto-open flag and each monitor's settings,
 * and rebuilds monitors from them. Dispose unsubscribes and disposes every monitor, then empties
 * the dictionary.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using PluginAbstractions = TradingPlatform.PresentationLayer.Plugins.Abstractions;

namespace TradingPlatform.PresentationLayer.CustomActions
{
    /// <summary>
    /// Container for storing items that implement the <see cref="IAlertMonitor"/> interface.
    /// </summary>
    public class AlertsManager : TradingPlatform.PresentationLayer.Plugins.CustomActions.IAlertsManager, IEnumerable<IAlertMonitor>, ICustomizable, IDisposable
    {
        /// <summary>
        /// Dictionary for storing alerts by their IDs.
        /// </summary>
        private readonly Dictionary<string, 낙.AlertMonitor> alerts;

        /// <summary>
        /// Lock object for thread safety.
        /// </summary>
        private readonly object syncRoot;

        /// <summary>
        /// Specifies whether the alerts log should be automatically opened when creating or editing an alert.
        /// </summary>
        private bool autoOpenAlertsLog;

        /// <summary>
        /// Represents an event that occurs in the alerts manager.
        /// </summary>
        private EventHandler<PluginAbstractions.CustomActions.Models.AlertsManagerEventArgs> updated;

        /// <summary>
        /// Constructor.
        /// </summary>
        public AlertsManager()
        {
            alerts = new Dictionary<string, 낙.AlertMonitor>();
            syncRoot = new object();
        }

        /// <inheritdoc/>
        public void Dispose()
        {
            // Iterating this goes through GetEnumerator's snapshot, so disposing monitors here
            // does not change the collection being walked.
            foreach (var alert in this)
                DisposeAlert(alert);

            lock (syncRoot)
                alerts.Clear();
        }

        #region IAlertsManager
        /// <inheritdoc/>
        public bool AutoOpenAlertsLog
        {
            get => autoOpenAlertsLog;
            set => autoOpenAlertsLog = value;
        }

        /// <inheritdoc/>
        public event EventHandler<PluginAbstractions.CustomActions.Models.AlertsManagerEventArgs> Updated
        {
            add => updated += value;
            remove => updated -= value;
        }

        /// <inheritdoc/>
        public void Initialize()
        {
        }

        /// <inheritdoc/>
        public IAlertMonitor Create(PluginAbstractions.CustomActions.Models.AlertMonitorParameters parameters)
        {
            if (parameters == null)
                throw new ArgumentNullException(nameof(parameters));
            if (parameters.ExpressionContainer == null)
                throw new ArgumentNullException(nameof(parameters.ExpressionContainer));
            if (parameters.Actions == null)
                throw new ArgumentNullException(nameof(parameters.Actions));

            // The concrete monitor is chosen by AlertMonitorType; the three null checks above run
            // first, so it is only built from complete parameters.
            var alert = 낙.AlertMonitor.CreateMonitor(parameters.AlertMonitorType);
            alert.SetParameters(parameters, EntityLifecycle.Created);
            // Subscribing before storing means the auto-delete check in OnAlertMonitorUpdated
            // already applies to the new monitor.
            alert.Updated += OnAlertMonitorUpdated;

            // Dictionary.Add throws if a monitor with the same UniqueId is already stored, and
            // then no Created event is raised.
            lock (syncRoot)
                alerts.Add(alert.UniqueId, alert);

            // The event is raised outside the lock and after the add, so handlers that enumerate
            // the manager see the new monitor.
            OnUpdated(EntityLifecycle.Created, alert);

            return alert;
        }

        /// <inheritdoc/>
        public void Edit(string alertMonitorId, PluginAbstractions.CustomActions.Models.AlertMonitorParameters parameters)
        {
            if (parameters == null)
                throw new ArgumentNullException(nameof(parameters));
            if (parameters.ExpressionContainer == null)
                throw new ArgumentNullException(nameof(parameters.ExpressionContainer));
            if (parameters.Actions == null)
                throw new ArgumentNullException(nameof(parameters.Actions));

            낙.AlertMonitor alert;

            // Only the lookup is locked; SetParameters and the event run outside it.
            lock (syncRoot)
            {
                // An unknown id is an error here, while Delete ignores it.
                if (!alerts.TryGetValue(alertMonitorId, out alert))
                    throw new InvalidOperationException("Alert monitor that should be updated was not found in storage. Id: " + alertMonitorId);
            }

            alert.SetParameters(parameters, EntityLifecycle.Updated);

            OnUpdated(EntityLifecycle.Updated, alert);
        }

        /// <inheritdoc/>
        public void Delete(string alertMonitorId)
        {
            낙.AlertMonitor alert;

            lock (syncRoot)
            {
                // Remove returns false for an unknown or already removed id, so repeated Delete
                // calls for one id dispose and report it just once.
                if (!alerts.Remove(alertMonitorId, out alert))
                    return;
            }

            DisposeAlert(alert);

            // Handlers of the Deleted event receive the monitor after it has been unsubscribed and
            // disposed.
            OnUpdated(EntityLifecycle.Deleted, alert);
        }
        #endregion

        #region Private methods
        private void OnAlertMonitorUpdated(object sender, PluginAbstractions.CustomActions.Models.AlertMonitorEventArgs e)
        {
            if (!(sender is PluginAbstractions.CustomActions.IAlertMonitor alert))
                return;

            // Both conditions are needed: a monitor that executed but keeps itself, or one that
            // has not executed yet, is left in place.
            if (alert.Status != PluginAbstractions.CustomActions.Models.AlertMonitorStatus.Executed || alert.AfterExecutionAction != PluginAbstractions.CustomActions.Models.AlertMonitorAfterExecutionAction.Delete)
                return;

            Delete(alert.UniqueId);
        }

        private void OnUpdated(EntityLifecycle lifecycle, IAlertMonitor alert)
        {
            // Copying the field first means an unsubscribe between the null check and the call
            // cannot leave a null delegate to invoke.
            var updated = this.updated;
            updated?.InvokeSafely(this, new PluginAbstractions.CustomActions.Models.AlertsManagerEventArgs() { Lifecycle = lifecycle, AlertMonitor = alert });
        }

        private void DisposeAlert(IAlertMonitor alert)
        {
            // Unsubscribing before Dispose keeps any Updated raised while the monitor is disposed
            // from reaching OnAlertMonitorUpdated.
            alert.Updated -= OnAlertMonitorUpdated;
            alert.Dispose();
        }
        #endregion

        #region IEnumerable<IAlertMonitor> implementation
        /// <inheritdoc/>
        public IEnumerator<IAlertMonitor> GetEnumerator()
        {
            // The lock covers a snapshot of the values; the walk reads that copy, so a concurrent
            // Create or Delete does not affect it.
            lock (syncRoot)
                return alerts.Values.ToList<IAlertMonitor>().GetEnumerator();
        }

        /// <summary>
        /// The non-generic enumerator reuses the snapshot from the generic one.
        /// </summary>
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
        #endregion

        /// <summary>
        /// Container with custom items.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                var result = new List<SettingItem>();

                // Each monitor becomes its own "Alert" group inside one group named Loc._Alerts,
                // wrapping that monitor's Settings.
                result.Add(new SettingItemBoolean(Loc._AutoOpenAlertsLog, AutoOpenAlertsLog));

                var alerts = new SettingItemGroup(Loc._Alerts, [.. this.Select(alert => new SettingItemGroup("Alert", alert.Settings))]);

                result.Add(alerts);

                return result;
            }

            set
            {
                // If the key is missing, the current flag is kept.
                AutoOpenAlertsLog = value.GetValueOrDefault(AutoOpenAlertsLog, Loc._AutoOpenAlertsLog);

                // Either Loc._Alerts or Loc.AlertMonitors is accepted as the list of saved
                // monitors, with Loc._Alerts checked first.
                if (value.TryGetValue(Loc._Alerts, out IList<SettingItem> alerts) || value.TryGetValue(Loc.AlertMonitors, out alerts))
                {
                    foreach (var alertObject in alerts)
                    {
                        // Entries whose value is not a settings list are skipped.
                        if (alertObject.Value is IList<SettingItem> alert)
                        {
                            // Restored alerts get an Updated subscription but raise no Created
                            // event, unlike alerts made through Create; a duplicate id makes Add
                            // throw.
                            var item = 낙.AlertMonitor.CreateMonitor(alert);
                            item.Updated += OnAlertMonitorUpdated;

                            lock (syncRoot)
                                this.alerts.Add(item.UniqueId, item);
                        }
                    }
                }
            }
        }
    }
}
