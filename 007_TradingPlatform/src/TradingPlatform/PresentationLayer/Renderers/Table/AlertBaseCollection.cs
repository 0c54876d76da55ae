/*
 * Holds a table's alerts and evaluates them against one row object at a time. CheckAlerts tests
 * each active alert, applies its after-execution rule, and collects the actions the alerts
 * produce. Those actions run only after every alert has been checked and the removals are done.
 * The Settings property saves coloring and filter alerts as named groups. Setting it rebuilds the
 * whole list through the constructor's factory and then calls the optional search-alert callback.
 * IsFilterRole, ClearCache and OnTickAsync each walk the same list.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class AlertBaseCollection: ICustomizable
    {
        /// <summary>
        /// Public and mutable; the indexer, Count and every method read this same list, so outside
        /// changes show up at once.
        /// </summary>
        public List<AlertBase> alerts = new List<AlertBase>();

        public AlertBase this[int index]
        {
            get { return this.alerts[index]; }
            set { this.alerts[index] = value; }
        }

        public int Count
        {
            get { return this.alerts.Count; }
        }

        /// <summary>
        /// Factory supplied by the owner; the Settings setter calls it once per saved group to get
        /// a blank alert before loading that group's settings.
        /// </summary>
        private readonly CreateNewAlertHandler CreateNewAlert;

        public AlertBaseCollection(CreateNewAlertHandler createNewAlert)
        {
            this.CreateNewAlert = createNewAlert;
        }

        /// <summary>
        /// Optional callback run at the end of the Settings setter, after the list has been
        /// rebuilt; when it is null, nothing runs.
        /// </summary>
        public CreateNewAlertHandler CreateNewSearchAlert;

        public void CheckAlerts(object obj, IColumnDefinitionProvider columnDefinitionProvider)
        {
            // Actions are only gathered here; they run in one pass at the end, in the order the
            // alerts added them.
            var actionsRun = new List<Plugins.CustomActions.RunActionHandler>();
            List<AlertBase> alertsToRemove = [];
            for (int i = 0; i < this.alerts.Count; i++)
            {
                var alertBase = this.alerts[i];
                // Skips disabled or incorrect alerts, and any alert that has already run
                // RepeatMaxCount times in the current period; e.g. with RepeatMaxCount 3 and
                // ExecutedInCurrentPeriod 3 the alert is not checked again.
                if (!alertBase.Enabled || !alertBase.CorrectAlert || alertBase.ExecutedInCurrentPeriod >= alertBase.RepeatMaxCount)
                {
                    continue;
                }

                bool executed = false;
                int actionsRunCountBefore = actionsRun.Count;
                if (alertBase.Check(obj, actionsRun, columnDefinitionProvider))
                {
                    // Counts as executed only if this alert's Check appended at least one action;
                    // a true result that adds none still applies the after-execution rule below
                    // but does not count toward repeats.
                    executed = actionsRun.Count > actionsRunCountBefore;
                    // Coloring and filter alerts skip both the after-execution rule and the repeat
                    // counter.
                    if (!alertBase.IsColoringAlert && !alertBase.FilterAlert)
                    {
                        //執行後行為
                        switch (alertBase.ExecuteState)
                        {
                            case AfterExecuteType.Stop:
                                alertBase.Enabled = false;
                                break;
                            case AfterExecuteType.Remove:
                                // Removal waits until the loop ends, because removing inside this
                                // index loop would shift the next alert into slot i and skip it.
                                alertsToRemove.Add(alertBase);
                                break;
                            case AfterExecuteType.RunAnotherAlert:
                                // Looks up the target by name; if several alerts share that name,
                                // only the first is enabled. The current alert is disabled either
                                // way.
                                AlertBase alertToRun = this.alerts.FirstOrDefault(a => a.Name == alertBase.AssignedAlert);
                                if (alertToRun != null)
                                    alertToRun.Enabled = true;
                                else
                                    Core.Instance.Loggers.Log("Trying to execute not existing Alert", LoggingLevel.System);
                                alertBase.Enabled = false;
                                break;
                        }

                        if (executed)
                        {
                            // Without repeats, one execution disables the alert; otherwise the
                            // counter rises until it reaches RepeatMaxCount, and from then on the
                            // check at the top of the loop skips it.
                            if (!alertBase.RepeatAlertActions)
                            {
                                alertBase.Enabled = false;
                                continue;
                            }
                            else if (alertBase.ExecutedInCurrentPeriod < alertBase.RepeatMaxCount)
                            {
                                alertBase.ExecutedInCurrentPeriod += 1;
                            }
                        }
                    }
                }
            }

            foreach (var item in alertsToRemove)
                alerts.Remove(item);

            // Runs after the removals, so an alert removed in this pass still has its queued
            // actions invoked on the same object.
            for (var i = 0; i < actionsRun.Count; i++)
                actionsRun[i].Invoke(obj);
        }

        /// <summary>
        /// True as soon as any enabled alert is a filter alert; false for an empty list.
        /// </summary>
        public bool IsFilterRole()
        {
            foreach (AlertBase alertBase in alerts)
            {
                if (alertBase.FilterAlert && alertBase.Enabled)
                    return true;
            }

            return false;
        }

        public void ClearCache()
        {
            for (var i = 0; i < this.alerts.Count; i++)
            {
                this.alerts[i].ClearCache();
            }
        }

        /// <summary>
        /// The getter returns a new list holding only non-search coloring or filter alerts, each as
        /// a group named after its alert; other alerts are left out.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settingGroups = [];
                for (int i = 0; i < this.alerts.Count; i++)
                {
                    if (this.alerts[i].IsColoringAlert || this.alerts[i].FilterAlert)
                    {
                        if(this.alerts[i].SearchAlert == false)
                            settingGroups.Add(new SettingItemGroup(this.alerts[i].Name, this.alerts[i].Settings));
                    }
                }
                return settingGroups;
            }
            set
            {
                // Setting replaces the whole collection: every existing alert, including any
                // search alert, is dropped first.
                this.alerts.Clear();
                foreach (var setting in value)
                {
                    // Each entry must be a SettingItemGroup whose Value is that alert's own
                    // settings list; any other item throws InvalidCastException here.
                    var holderList = (IList<SettingItem>)((SettingItem)(SettingItemGroup)setting).Value;
                    var alert = this.CreateNewAlert();
                    alert.Settings = holderList;
                    this.alerts.Add(alert);
                }

                // The getter leaves search alerts out, so none comes back from the saved groups;
                // this callback runs once the list is rebuilt.
                this.CreateNewSearchAlert?.Invoke();
            }
        }

        public void OnTickAsync()
        {
            for (int i = 0; i < this.alerts.Count; i++)
            {
                var alert = this.alerts[i];

                // Unlike CheckAlerts, this does not skip alerts that have reached RepeatMaxCount.
                if (!alert.Enabled || !alert.CorrectAlert)
                    continue;

                alert.OnTickAsync();
            }
        }

    }
}
