/*
 * Holds one alert's configuration, its condition groups and custom actions, plus a per-period
 * firing counter. A subclass supplies concrete alert, condition and action objects through
 * CreateInstance, CreateConditionInstance and CreateActionInstance. Clone uses them to build deep
 * copies, and the Settings setter uses them to rebuild the alert from saved settings. The Settings
 * getter flattens the alert into a tree of named setting items and the setter reads the same tree
 * back, so the two must agree on names and nesting. A caller drives OnTickAsync on each tick: it
 * disables the alert once it has expired and resets ExecutedInCurrentPeriod whenever the clock
 * enters a new repeat period.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Net;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public abstract partial class AlertBase : ICloneable, ICustomizable, IUniqueID, ITableCustomActionContext
    {
        /// <summary>
        /// Shared by every alert in the process. The constructor increments it with
        /// Interlocked.Increment, so concurrent constructions still get distinct ids, the first
        /// being "1".
        /// </summary>
        private static long uniqueId;
        /// <summary>
        /// Index of the repeat period seen on the previous OnTickAsync call. The value -1 means no
        /// tick has happened yet, so the first tick only records the period and does not reset the
        /// counter.
        /// </summary>
        private long executedAlertPeriod = -1;
        private string uniqueID;
        private string name;
        private bool filterAlert;
        private bool needConfirmTrading;
        private bool expire;
        private DateTime expiryTime;
        private bool repeatAlertActions;
        private int repeatMaxCount;
        private int repeatPeriodMinutes;
        /// <summary>
        /// Per-period counter that OnTickAsync zeroes on entering a new period and ClearCache
        /// zeroes on demand.
        /// </summary>
        private int executedInCurrentPeriod;

        public bool Enabled;
        public List<ConditionGroupBase> ConditionGroups;
        public List<CustomAction> actions;
        public bool SearchAlert;
        public bool CorrectAlert;
        public bool IsColoringAlert;
        public string AssignedAlert;
        public AfterExecuteType ExecuteState;

        public string UniqueId
        {
            get { return uniqueID; }
            set { uniqueID = value; }
        }

        public string Name
        {
            get { return name; }
            // The name is stored HTML-encoded, so reading it back yields the encoded form, and
            // Clone copies that stored form directly.
            set { name = WebUtility.HtmlEncode(value); }
        }
        public bool FilterAlert
        {
            get { return filterAlert; }
            set { filterAlert = value; }
        }
        public bool NeedConfirmTrading
        {
            get { return needConfirmTrading; }
            set { needConfirmTrading = value; }
        }
        public bool Expire
        {
            get { return expire; }
            set { expire = value; }
        }
        public DateTime ExpiryTime
        {
            get { return expiryTime; }
            set { expiryTime = value; }
        }
        public bool RepeatAlertActions
        {
            get { return repeatAlertActions; }
            set { repeatAlertActions = value; }
        }
        public int RepeatMaxCount
        {
            get { return repeatMaxCount; }
            set { repeatMaxCount = value; }
        }
        public int RepeatPeriodMinutes
        {
            get { return repeatPeriodMinutes; }
            set { repeatPeriodMinutes = value; }
        }

        public int ExecutedInCurrentPeriod
        {
            get { return executedInCurrentPeriod; }
            set { executedInCurrentPeriod = value; }
        }

        public AlertBase()
        {
            UniqueId = System.Threading.Interlocked.Increment(ref uniqueId).ToString();
            Enabled = true;
            ExecuteState = AfterExecuteType.Restart;
            name = string.Empty;
            CorrectAlert = true;
            NeedConfirmTrading = true;
            // The expiry date starts one year after the current UTC time, but Expire stays false,
            // so OnTickAsync ignores it until Expire is switched on.
            ExpiryTime = Core.Instance.TimeUtils.DateTimeUtcNow.AddYears(1);
            RepeatAlertActions = true;
            // With these defaults the repeat window is one minute and RepeatMaxCount is 1.
            RepeatMaxCount = 1;
            RepeatPeriodMinutes = 1;
            ConditionGroups = new List<ConditionGroupBase>();
            this.actions = new List<CustomAction>();
        }

        public virtual bool Check(object obj, List<RunActionHandler> actionsRun, IColumnDefinitionProvider columnDefinitionProvider)
        {
            return default;
        }

        public virtual ConditionBase CreateConditionInstance()
        {
            return new ConditionBase();
        }

        public virtual object Clone()
        {
            var alert = CreateInstance();

            // Clone copies both Expire and ExpiryTime, so the copy expires as the source does.
            alert.name = name;
            alert.Expire = Expire;
            alert.Enabled = Enabled;
            alert.FilterAlert = FilterAlert;
            alert.SearchAlert = SearchAlert;
            alert.IsColoringAlert = IsColoringAlert;
            alert.NeedConfirmTrading = NeedConfirmTrading;
            alert.RepeatAlertActions = RepeatAlertActions;
            alert.RepeatMaxCount = RepeatMaxCount;
            alert.RepeatPeriodMinutes = RepeatPeriodMinutes;
            alert.ExpiryTime = ExpiryTime;
            alert.ExecuteState = ExecuteState;
            alert.AssignedAlert = AssignedAlert;

            // Groups are rebuilt rather than shared and each condition is cloned, so editing the
            // copy's conditions leaves this alert untouched. The actions below are cloned the same
            // way.
            for (var i = 0; i < ConditionGroups.Count; i++)
            {
                var group = new ConditionGroupBase();

                for (var j = 0; j < ConditionGroups[i].Conditions.Count; j++)
                    group.Conditions.Add((ConditionBase)ConditionGroups[i].Conditions[j].Clone());

                alert.ConditionGroups.Add(group);
            }

            for (var i = 0; i < this.actions.Count; i++)
                alert.actions.Add((CustomAction)this.actions[i].Clone());

            return alert;
        }

        public override string ToString()
        {
            // A disabled alert gets an extra suffix after its name. An enabled one ends with a
            // trailing space and nothing else.
            return Name + " " + (Enabled ? string.Empty : g.qf.냣냹());
        }

        /// <summary>
        /// Flattens the groups into one list in group order and drops the group boundaries. The
        /// list holds the same condition objects, not copies.
        /// </summary>
        public List<ConditionBase> GetConditionsPlain()
        {
            var list = new List<ConditionBase>();
            for (var i = 0; i < ConditionGroups.Count; i++)
                for (var j = 0; j < ConditionGroups[i].Conditions.Count; j++)
                    list.Add(ConditionGroups[i].Conditions[j]);
            return list;
        }

        /// <summary>
        /// Replaces all groups. With and true every condition goes into a single group; otherwise
        /// each condition gets its own group, so three conditions give one group or three groups.
        /// An empty list gives one empty group or no groups. Passing GetConditionsPlain output back
        /// with and true merges all former groups into one.
        /// </summary>
        public void SetConditionsPlain(List<ConditionBase> conditions, bool and)
        {
            ConditionGroups.Clear();
            if (and)
            {
                var groupBase = new ConditionGroupBase();
                groupBase.Conditions.AddRange(conditions);
                ConditionGroups.Add(groupBase);
            }
            else
            {
                for (var i = 0; i < conditions.Count; i++)
                {
                    var groupBase = new ConditionGroupBase();
                    groupBase.Conditions.Add(conditions[i]);
                    ConditionGroups.Add(groupBase);
                }
            }
        }

        /// <summary>
        /// Create this condition instance.
        /// </summary>
        protected abstract AlertBase CreateInstance();

        [Browsable(false)]
        public System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> Settings
        {
            get
            {
                // Name is read through its property, so the already HTML-encoded form is what gets
                // saved.
                var settings = new System.Collections.Generic.List<TradingPlatform.BusinessLayer.SettingItem>
                {
                    new SettingItemString(g.qf.냺(), Name),
                    new SettingItemBoolean(g.qf.냣넉(), FilterAlert),
                    new SettingItemBoolean(g.qf.냶낦(), Enabled),
                    new SettingItemBoolean(g.qf.냣낥(), NeedConfirmTrading),
                    new SettingItemBoolean(g.qf.냣낼(), RepeatAlertActions),
                    new SettingItemInteger(g.qf.냣냥(), RepeatMaxCount),
                    new SettingItemInteger(g.qf.냣냽(), RepeatPeriodMinutes),
                    new SettingItemBoolean(g.qf.냣낝(), IsColoringAlert),
                    new SettingItemInteger(g.qf.냣낹(), (int) ExecuteState),
                    new SettingItemDateTime(g.qf.냣내(), ExpiryTime),
                }; // если в этот массив будут добавлены настройки, их надо расположить на нужном месте

                // AssignedAlert is written only when non-empty. On load it is read only if
                // present, so an alert saved with an empty value keeps whatever AssignedAlert it
                // already had.
                if (!string.IsNullOrEmpty(AssignedAlert))
                    settings.Add(new SettingItemString(g.qf.냣낯(), AssignedAlert));

                // Conditions are nested three levels deep: a root group, one group per condition
                // group, and one group per condition holding that condition's own settings. The
                // setter walks the same nesting.
                IList<TradingPlatform.BusinessLayer.SettingItem> settingsConditions = new System.Collections.Generic.List<TradingPlatform.BusinessLayer.SettingItem>();
                for (var i = 0; i < ConditionGroups.Count; i++)
                {
                    System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> settingItems = new System.Collections.Generic.List<TradingPlatform.BusinessLayer.SettingItem>();
                    for (var j = 0; j < ConditionGroups[i].Conditions.Count; j++)
                        settingItems.Add(new SettingItemGroup(g.qf.냣낪() + i, ConditionGroups[i].Conditions[j].Settings));
                    settingsConditions.Add(new SettingItemGroup(g.qf.냣낱(), settingItems));
                }
                settings.Add(new SettingItemGroup(g.qf.냣냓(), settingsConditions));

                var settingsActions = new System.Collections.Generic.List<TradingPlatform.BusinessLayer.SettingItem>();
                // Each action is saved as a group of its own settings. The setter later recovers
                // the action type from inside that group.
                for (var i = 0; i < this.actions.Count; i++)
                    settingsActions.Add(new SettingItemGroup(g.qf.냣냷() + i, this.actions[i].Settings));
                settings.Add(new SettingItemGroup(g.qf.냣냌(), settingsActions));

                return settings;
            }
            set
            {
                // A failing cast or lookup anywhere jumps to the catch, which only logs. Values
                // assigned before the failure stay, so the alert can end up partly restored, for
                // example with ConditionGroups already cleared.
                try
                {
                    var settings = new SettingsHolder(value);
                    // Name and Enabled are read with the indexer; the other entries are read only
                    // when present, so missing entries keep their current values. Name goes into
                    // the field directly because the saved value is already encoded. Going through
                    // the property would encode it again, turning & into &amp; on one load and
                    // &amp;amp; on the next.
                    name = settings[g.qf.냺()].Value.ToString();
                    Enabled = (bool)settings[g.qf.냶낦()].Value;
                    if (settings.TryGetValue(g.qf.냣넉(), out var setting))
                        FilterAlert = (bool)setting.Value;
                    if (settings.TryGetValue(g.qf.냣낝(), out setting))
                        IsColoringAlert = (bool)setting.Value;
                    if (settings.TryGetValue(g.qf.냣낥(), out setting))
                        NeedConfirmTrading = (bool)setting.Value;
                    if (settings.TryGetValue(g.qf.냣낼(), out setting))
                        RepeatAlertActions = (bool)setting.Value;
                    if (settings.TryGetValue(g.qf.냣냥(), out setting))
                        RepeatMaxCount = (int)setting.Value;
                    if (settings.TryGetValue(g.qf.냣냽(), out setting))
                        RepeatPeriodMinutes = (int)setting.Value;
                    if (settings.TryGetValue(g.qf.냣낹(), out setting))
                        ExecuteState = (AfterExecuteType)setting.Value;
                    if (settings.TryGetValue(g.qf.냣낯(), out setting))
                        AssignedAlert = setting.Value.ToString();
                    if (settings.TryGetValue(g.qf.냣내(), out setting))
                        ExpiryTime = (DateTime)setting.Value;
                    ConditionGroups.Clear();
                    var settingsRoot = (System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem>)((SettingItemGroup)settings[g.qf.냣냓()]).Value;
                    foreach (var item in settingsRoot)
                    {
                        var settingsCondition = (System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem>)((SettingItemGroup)item).Value;
                        var group = new ConditionGroupBase();
                        foreach (var item1 in settingsCondition)
                        {
                            var settingItems = (System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem>)((SettingItemGroup)item1).Value;
                            // Each saved condition becomes a fresh instance from the subclass
                            // factory and is filled from its own settings group.
                            var condition = this.CreateConditionInstance();
                            condition.Settings = settingItems;
                            group.Conditions.Add(condition);
                        }
                        ConditionGroups.Add(group);
                    }
                    // The existing actions are disposed before the list is cleared, because new
                    // instances replace them wholesale.
                    for (var i = 0; i < this.actions.Count; i++)
                        this.actions[i].Dispose();
                    this.actions.Clear();
                    settingsRoot = (System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem>)((SettingItemGroup)settings[g.qf.냣냌()]).Value;
                    foreach (var item in settingsRoot)
                    {
                        var settingsAction = (System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem>)((SettingItemGroup)item).Value;
                        var settingsHolder = new SettingsHolder(settingsAction);
                        // The action type is read from the action's own settings first, so the
                        // subclass factory can build the right kind of action before the full
                        // settings are applied to it.
                        var customActionType = (CustomActionType)settingsHolder[g.qf.냣낢()].Value;
                        var action = CreateActionInstance(customActionType, this);
                        action.Settings = settingsAction;
                        this.actions.Add(action);
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }
        public abstract CustomAction CreateActionInstance(CustomActionType code, AlertBase alert);

        public virtual void ClearCache()
        {
            ExecutedInCurrentPeriod = 0;
        }

        public void OnTickAsync()
        {
            // An expired alert is disabled and logged, and the period bookkeeping is skipped for
            // that tick.
            var now = Core.Instance.TimeUtils.DateTimeUtcNow;
            if (Expire && now > ExpiryTime)
            {
                Enabled = false;
                Core.Instance.Loggers.Log($"{g.qf.냣냊()}{Name}{g.qf.냣냛()}", TradingPlatform.BusinessLayer.LoggingLevel.System);
                return;
            }
            // The period index counts whole repeat periods since DateTime tick zero, so boundaries
            // fall on fixed clock marks rather than on the first firing. With RepeatPeriodMinutes
            // 5, ticks at 10:03 and 10:04 give the same index, and a tick at 10:05 gives the next
            // index and resets the counter. RepeatPeriodMinutes must be above zero: zero makes the
            // divisor zero and the long division throws.
            var period = now.Ticks / TimeSpan.FromMinutes(RepeatPeriodMinutes).Ticks;
            if (period > executedAlertPeriod && executedAlertPeriod != -1)
            {
                ExecutedInCurrentPeriod = 0;
            }
            executedAlertPeriod = period;
        }
    }
}
