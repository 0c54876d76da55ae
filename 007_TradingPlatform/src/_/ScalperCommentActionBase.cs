/*
 * Base for a scalper comment action that can be started from a quick-action button, from a menu
 * item or by a repeating timer, and that hands the work to one of several wrapper objects chosen
 * in settings. The constructor builds one wrapper per entry of AvailableWrappersType into a
 * read-only dictionary, and WrapperType keeps currentWrapper pointing at the selected one. The
 * Settings getter builds the setting tree, including each wrapper's own items grouped under the
 * wrapper key's description, and the setter reads the same keys back. Enabled, UseAutoAction and
 * AutoActionPeriod call UpdateTimer when they change, and each trigger that passes its checks
 * calls the subclass's ExecuteAction.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Timers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using 넎;
using 너;

namespace 난
{
    internal abstract class ScalperCommentActionBase : ICustomizable, IDisposable
    {
        /// <summary>
        /// Master switch; together with EnabledAction and UseAutoAction it decides whether the
        /// timer runs and whether the menu item is enabled.
        /// </summary>
        private bool enabled = false;
        private bool enabledAction = false;
        private 난넃 wrapperType;
        private bool useAutoAction = false;
        /// <summary>
        /// Period in minutes; the setter converts it to milliseconds for the timer.
        /// </summary>
        private int autoActionPeriod = 0;
        /// <summary>
        /// Keyed by wrapper type; it is filled once in the constructor and not changed after that.
        /// </summary>
        private ReadOnlyDictionary<난넃, 난낖> wrappers = null;
        protected 난낖 currentWrapper = null;
        private ScalperCommentCache scalperCommentCache = null;
        /// <summary>
        /// While UpdateTimer keeps it running, it raises OnTimerElapsed once every AutoActionPeriod
        /// minutes.
        /// </summary>
        protected readonly Timer autoActionTimer = null;
        /// <summary>
        /// Raised by the base ExecuteAction, so an override raises it only if it calls
        /// base.ExecuteAction.
        /// </summary>
        public Action ActionExecuted = null;

        public ScalperCommentActionBase(ScalperCommentCache 인스턴스)
        {
            ScalperCommentCache = 인스턴스;
            autoActionTimer = new Timer();
            autoActionTimer.Elapsed += OnTimerElapsed;
            Dictionary<난넃, 난낖> dic = new Dictionary<난넃, 난낖>();
            // AvailableWrappersType is read here, during base construction, so an override must
            // not rely on fields of the derived class.
            foreach (난넃 element in AvailableWrappersType)
            {
                switch (element)
                {
                    // Only these four values get an instance. Any other value in
                    // AvailableWrappersType is left out of the dictionary, and selecting it later
                    // makes the WrapperType setter throw KeyNotFoundException.
                    case 난넃.낒너낲: dic[element] = new 넎냗(); break;
                    case 난넃.낒너낕: dic[element] = new 넎냠(); break;
                    case 난넃.낒너낢: dic[element] = new 넎냩(); break;
                    case 난넃.낒너낶: dic[element] = new 넎낔(); break;
                }
            }
            wrappers = new ReadOnlyDictionary<난넃, 난낖>(dic);
            // The first available type becomes the default. If the array is empty, FirstOrDefault
            // yields the enum's default value, which the WrapperType setter then looks up in the
            // dictionary.
            WrapperType = AvailableWrappersType.FirstOrDefault();
            Enabled = false;
            EnabledAction = false;
            UseAutoAction = false;
            // autoActionPeriod starts at 0, so assigning 1 passes the change check and sets the
            // timer interval to 60000 ms. The three assignments above equal the field defaults and
            // change nothing.
            AutoActionPeriod = 1;
        }

        public bool Enabled
        {
            get { return enabled; }
            set
            {
                if (value != enabled)
                {
                    enabled = value;
                    UpdateTimer();
                }
            }
        }

        /// <summary>
        /// Setting this does not call UpdateTimer, so the timer's state stays as it is until
        /// Enabled, UseAutoAction or AutoActionPeriod next changes; the subclass ExecuteAction
        /// checks EnabledAction itself.
        /// </summary>
        protected bool EnabledAction
        {
            get { return enabledAction; }
            set { enabledAction = value; }
        }

        private 난넃 WrapperType
        {
            get { return wrapperType; }
            set
            {
                wrapperType = value;
                // Throws KeyNotFoundException for a type that has no wrapper in the dictionary.
                currentWrapper = wrappers[wrapperType];
            }
        }

        protected bool UseAutoAction
        {
            get { return useAutoAction; }
            set
            {
                if (value != useAutoAction)
                {
                    useAutoAction = value;
                    UpdateTimer();
                }
            }
        }

        protected int AutoActionPeriod
        {
            get { return autoActionPeriod; }
            set
            {
                if (value != autoActionPeriod)
                {
                    autoActionPeriod = value;
                    // The value is in minutes, so 5 gives an Interval of 300000 ms; the settings
                    // field enforces a minimum of 1.
                    autoActionTimer.Interval = autoActionPeriod * 60000;
                    UpdateTimer();
                }
            }
        }

        protected ScalperCommentCache ScalperCommentCache
        {
            get { return scalperCommentCache; }
            private set
            {
                scalperCommentCache = value;
            }
        }

        protected abstract string ActionName { get; }

        protected abstract string QuickActionName { get; }

        /// <summary>
        /// Read in the constructor and again on each Settings get; each subclass returns a new
        /// array on every call.
        /// </summary>
        protected abstract 난넃[] AvailableWrappersType { get; }

        public IList<SettingItem> Settings
        {
            get
            {
                // The selector, the wrapper items, the quick-action button and the period field
                // are shown only while the EnabledAction switcher is on.
                SettingItemRelationVisibility visibility = new SettingItemRelationVisibility(g.qf.냎낮(), true);
                List<SettingItem> settings = new List<SettingItem>
                {
                    new SettingItemBoolean(g.qf.냶낦(), Enabled) { VisibilityMode = VisibilityMode.Public },
                    new SettingItemBooleanSwitcher(g.qf.냎낮(), EnabledAction) { Text = loc._(ActionName, null, g.qf.낰낿()), SortIndex = 0, ValueChangingBehavior = SettingItemValueChangingBehavior.UpdateOnLostFocus }
                };

                List<SelectItem> list = new List<SelectItem>();
                foreach (난넃 e in AvailableWrappersType)
                {
                    // Each option carries the enum's integer value, which the setter casts back to
                    // 난넃.
                    list.Add(new SelectItem(loc._(EnumExtensions.GetDescription(e), null, g.qf.낰낿()), (int)e));
                }
                SettingItemSelectorLocalized selector = new SettingItemSelectorLocalized(g.qf.낰낒(),
                    new SelectItem(g.qf.냐(), (int)WrapperType), list)
                {
                    Text = loc._(g.qf.낰낭(), null, g.qf.낰낿()),
                    Relation = visibility,
                    SortIndex = 0,
                    ValueChangingBehavior = SettingItemValueChangingBehavior.UpdateOnLostFocus
                };
                settings.Add(selector);

                // Resulting order: switcher and selector at 0, wrapper groups at 10, quick action
                // at 15 and the period field at 20.
                int startSortIndex = 20;
                // Copies the period field's Enabled state onto dependent items; it is handed to
                // each wrapper's item builder.
                var rl = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { { g.qf.낰넌(), null } },
                    (t) =>
                    {
                        t.DependentItem.Enabled = t.ChangedItem.Enabled;
                        return true;
                    });
                IList<SettingItem> items = CreateWrapperSettings(visibility, rl, selector, startSortIndex);
                foreach (SettingItem item in items)
                {
                    // CreateWrapperSettings builds its groups with index 0, so each group is moved
                    // to 10 and sits between the selector and the quick-action button.
                    if (item.SortIndex < startSortIndex) { item.SortIndex = 10; }
                }
                settings.AddRange(items);

                settings.Add(new SettingItemAction(g.qf.낰냶(), OnQuickActionClicked, 0)
                {
                    Text = loc._(QuickActionName, null, g.qf.낰낿()),
                    SortIndex = 15,
                    Relation = visibility
                });

                // The toggler's checked state is the auto-action flag, which the setter reads back
                // as prms.Enabled; the number is the period in minutes.
                settings.Add(new SettingItemInteger(g.qf.낰넌(), AutoActionPeriod)
                {
                    Text = loc._(g.qf.낰냎() + ActionName + g.qf.낰낰(), null, g.qf.낰낿()),
                    Minimum = 1,
                    Increment = 1,
                    UseEnabilityToggler = true,
                    Enabled = UseAutoAction,
                    Relation = visibility,
                    SortIndex = startSortIndex,
                    ValueChangingBehavior = SettingItemValueChangingBehavior.UpdateOnLostFocus
                });

                return settings;
            }

            set
            {
                // Each key is optional and only the values present are applied; a value of the
                // wrong type makes its cast throw.
                SettingsHolder sh = new SettingsHolder(value);
                if (sh.TryGetValue(g.qf.냶낦(), out var prms))
                {
                    Enabled = (bool)prms.Value;
                }
                if (sh.TryGetValue(g.qf.냎낮(), out prms))
                {
                    EnabledAction = (bool)prms.Value;
                }
                if (sh.TryGetValue(g.qf.낰낒(), out prms))
                {
                    WrapperType = (난넃)((SelectItem)prms.Value).Value;
                }
                // The period is applied before the flag, and each setter calls UpdateTimer only
                // when its value actually changes.
                if (sh.TryGetValue(g.qf.낰넌(), out prms))
                {
                    AutoActionPeriod = (int)prms.Value;
                    UseAutoAction = prms.Enabled;
                }

                // Each wrapper's settings come back as the group named after its key's
                // description, as built in CreateWrapperSettings.
                foreach (var wrapper in wrappers)
                {
                    if (sh.TryGetValue(wrapper.Key.GetDescription(), out prms))
                    {
                        if (prms is SettingItemGroup isig)
                        {
                            wrapper.Value.Settings = isig.Value as IList<SettingItem>;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The item is greyed out unless the action is enabled, switched on and the current wrapper
        /// reports ready; OnMenuItemClicked runs no checks of its own.
        /// </summary>
        public virtual List<NativeMenuItem> GetMenuItems()
        {
            return new List<NativeMenuItem>()
            {
                new NativeMenuItem()
                {
                    Text = QuickActionName,
                    Enabled = Enabled && EnabledAction && IsWrapperReady(),
                    Action = OnMenuItemClicked
                }
            };
        }

        protected virtual void ExecuteAction(난냾 타입)
        {
            ActionExecuted?.Invoke();
        }

        protected virtual void UpdateTimer()
        {
            // The timer runs only while all three flags are on and the period is at least 1.
            // Stopping before Start restarts the countdown, so any change begins a full new
            // interval.
            if (Enabled && EnabledAction && UseAutoAction && AutoActionPeriod >= 1)
            {
                if (autoActionTimer.Enabled)
                {
                    autoActionTimer.Stop();
                }

                autoActionTimer.Start();
            }
            else
            {
                autoActionTimer.Stop();
            }
        }

        /// <summary>
        /// Button handler: it runs the action when the action is enabled and the wrapper is ready,
        /// and shows an error box otherwise. EnabledAction is left for the subclass to check.
        /// </summary>
        private object OnQuickActionClicked(object obj)
        {
            if (Enabled && IsWrapperReady())
            {
                ExecuteAction(난냾.낒너났);
            }
            else
            {
                Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters()
                {
                    Message = loc._(g.qf.낰낣(), null, g.qf.낰낿()),
                    Buttons = MessageBoxButton.OK,
                    IconType = MessageBoxIconType.Error
                }, null);
            }

            return null;
        }

        /// <summary>
        /// Passes 낒너낡, whereas both click handlers pass 낒너났; a tick that arrives while the action
        /// is disabled or the wrapper is not ready is dropped without notice.
        /// </summary>
        private void OnTimerElapsed(object sender, ElapsedEventArgs e)
        {
            if (Enabled && IsWrapperReady())
            {
                ExecuteAction(난냾.낒너낡);
            }
        }

        /// <summary>
        /// Builds one group per wrapper from the items that wrapper returns. Each item gets a
        /// relation that shows it only while the switcher is on and the selector's value equals the
        /// wrapper's Type as an integer.
        /// </summary>
        private IList<SettingItem> CreateWrapperSettings(SettingItemRelation 부모필드, SettingItemRelation 자식필드, SettingItem 필드들, int 시작인덱스)
        {
            List<SettingItem> settings = new List<SettingItem>();
            foreach (var wrapperObject in wrappers)
            {
                IList<SettingItem> items = wrapperObject.Value.낿(자식필드, 시작인덱스);
                foreach (var item in items)
                {
                    var relation = new SettingItemMultipleRelation(
                        부모필드,
                        new SettingItemRelationVisibility(필드들.Name, (int)wrapperObject.Value.Type))
                    { MultipleRelationCondition = MultipleRelationCondition.And };
                    // An item that already has its own relation keeps it as a third condition,
                    // joined with And.
                    if (item.Relation == null)
                    {
                        item.Relation = relation;

                    }
                    else
                    {
                        item.Relation = new SettingItemMultipleRelation(부모필드, item.Relation, new SettingItemRelationVisibility(필드들.Name, (int)wrapperObject.Value.Type)) { MultipleRelationCondition = MultipleRelationCondition.And };
                    }

                }
                // The group name is the wrapper key's description, which is the same key the
                // Settings setter looks up.
                var group = new SettingItemGroup(wrapperObject.Key.GetDescription(), items, 0);
                settings.Add(group);
            }
            return settings;
        }

        private bool IsWrapperReady()
        {
            return currentWrapper != null && currentWrapper.낰();
        }

        /// <summary>
        /// Unsubscribes and stops the timer, then clears the cache reference; the export subclass
        /// checks that reference before it does any work.
        /// </summary>
        public virtual void Dispose()
        {
            autoActionTimer.Elapsed -= OnTimerElapsed;
            autoActionTimer?.Stop();
            autoActionTimer?.Dispose();
            ScalperCommentCache = null;
        }

        /// <summary>
        /// Passes the same value as the quick-action button.
        /// </summary>
        private void OnMenuItemClicked(NativeMenuItem item)
        {
            ExecuteAction(난냾.낒너났);
        }
    }
}
