/*
 * Builds and manages the child view controllers for a list of setting items inside one HTML
 * container. Visible, non-virtual settings are rendered ungrouped first, then under one separator
 * per group in group order. Parent-to-child relations between settings are indexed by name, so a
 * value change re-evaluates dependent settings, recursively. A changed value is either forwarded
 * at once or held as pending until ApplyChangesForManualItems or CancelChangesForManualItems runs.
 * A cancel restores values from a snapshot taken whenever Settings is assigned or pending changes
 * are applied.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;
    using TradingPlatform.BusinessLayer.Serialization;
    using TradingPlatform.PresentationLayer.Plugins.Serialization;


    public class SettingItemContainerViewController : ViewController, ILocalizable
    {
        #region Constructors

        public SettingItemContainerViewController(IHtmlBindable bindedObject, string containerId) : base(bindedObject, containerId)
        {
            this.settingRelations = new();
            this.settingValueDependencies = new();
            this.settingRawRelations = new();
            this.settingRawValueDependencies = new();

            this.Controllers = new List<TemplateViewController>();
            this.pendingForApplyingItems = new List<SettingItemViewController>();

            this.setQuietly = new();

            this.Settings = new List<SettingItem>();
        }
        #endregion Constructors

        /// <summary>
        /// Orders groups by SortIndex, then by Text. Because SortedDictionary uses this comparer
        /// for key equality, two groups with equal SortIndex and Text share one entry, and their
        /// settings are merged under one separator.
        /// </summary>
        private class SettingGroupsComparer : IComparer<ISettingsGroup>
        {
            public int Compare(ISettingsGroup x, ISettingsGroup y)
            {
                if (x.SortIndex != y.SortIndex)
                    return x.SortIndex.CompareTo(y.SortIndex);

                return x.Text.CompareTo(y.Text);
            }
        }

        #region Properties

        [Bindable("settings")]
        public IList<SettingItem> Settings
        {
            get
            {
                return this.settings;
            }

            // A null value becomes an empty list and any other value is copied, so later edits to
            // the caller's list do not reach this controller.
            set
            {
                if (value == null)
                    value = new List<SettingItem>();
                else
                    value = new List<SettingItem>(value);

                var oldSettings = this.settings;
                if (!this.SetValue(ref this.settings, value))
                    return;

                // Handlers move from the old items to the new ones, so property changes are only
                // observed on the current settings.
                if (oldSettings != null)
                {
                    foreach (var s in oldSettings)
                        s.PropertyChanged -= this.SettingItem_PropertyChanged;
                }

                foreach (var s in value)
                    s.PropertyChanged += this.SettingItem_PropertyChanged;

                // Relations must be indexed before Populate, because OnPopulate calls
                // CheckRelation for every displayed setting and that reads these dictionaries.
                PopulateDepedenciesDictionaries(this.Settings, this.settingRelations, this.settingValueDependencies);

                this.Populate();

                // The snapshot is taken after population, so it includes values already adjusted
                // by relation checks during populate.
                this.SaveValues();
            }
        }

        public IList<SettingItem> AllAvailableSettings
        {
            get
            {
                return this.allAvailableSettings;
            }

            // These settings feed only the raw relation dictionaries. CheckRelation falls back to
            // them for a setting that has no dependents among the displayed Settings.
            set
            {
                if (value == null)
                    this.allAvailableSettings.Clear();
                else
                     this.allAvailableSettings = new List<SettingItem>(value);


                PopulateDepedenciesDictionaries(this.AllAvailableSettings, this.settingRawRelations, this.settingRawValueDependencies);
            }
        }
        public event Action<SettingItem> SettingItemValueChangedByRelation;

        public override bool SlimModeEnabled
        {
            get => base.SlimModeEnabled;
            set
            {
                base.SlimModeEnabled = value;
                foreach (TemplateViewController control in this.Controllers)
                {
                    control.SlimModeEnabled = value;
                }
            }
        }

        public event Action PendingForApplyingItemsChanged;

        public List<SettingItemViewController> PendingForApplyingItems
        {
            get
            {
                return this.pendingForApplyingItems;
            }
        }

        #region Virtual Properties
        /// <summary>
        /// Reports the first child controller that has a non-empty error, or null when none does.
        /// </summary>
        public override string Error => this.Controllers?.FirstOrDefault(c => !string.IsNullOrEmpty(c.Error))?.Error;

        private ViewControllerFactory customFactory;
        public ViewControllerFactory CustomFactory
        {
            get
            {
                return this.customFactory;
            }
            set
            {
                this.customFactory = value;
            }
        }
        #endregion Virtual Properties

        #endregion Properties

        #region Event handlers

        protected override void OnPopulate()
        {
            // Removes the previous HTML and disposes the existing child controllers before
            // everything is rebuilt.
            this.Clear();

            // Virtual settings and settings that disallow visualization are neither rendered nor
            // checked for relations here.
            var allSettings = this.Settings.Where(s => s.Type != SettingItemType.Virtual && s.IsVisualizationAllowed).ToArray();

            this.settingFabricDictionary = new SortedDictionary<ISettingsGroup, IList<SettingItem>>(new SettingGroupsComparer());
            var ungroupedSettings = new List<SettingItem>();
            foreach (var settingItem in allSettings)
            {
                // Relations are evaluated with isPopulating set to true while the items are
                // sorted, so dependents are adjusted before any controller for them is created.
                this.CheckRelation(settingItem, true);

                if (settingItem.SeparatorGroup == null)
                {
                    ungroupedSettings.Add(settingItem);
                    continue;
                }

                if (this.settingFabricDictionary.TryGetValue(settingItem.SeparatorGroup, out var settings))
                    settings.Add(settingItem);
                else
                    this.settingFabricDictionary.Add(settingItem.SeparatorGroup, new List<SettingItem>() { settingItem });
            }

            // add ungrouped controllers first
            if (ungroupedSettings.Count > 0)
            {
                // Ungrouped settings go directly into this container's element, in SortIndex
                // order, ahead of every group.
                ungroupedSettings = ungroupedSettings
                    .OrderBy(s => s.SortIndex)
                    .ToList();

                foreach (var ungroupedSetting in ungroupedSettings)
                    this.CreateController(ungroupedSetting, this.ElementId);
            }

            foreach (var group in this.settingFabricDictionary)
            {
                var kvp = group;
                var text = kvp.Key.Text;
                var separatorGroup = kvp.Key as SettingItemSeparatorGroup;
                if (!string.IsNullOrEmpty(separatorGroup.Key))
                    text = separatorGroup.Key;
                // The initial expanded state is the group's stored ExpandedState when it has one,
                // otherwise its DefaultExpandedState. A group that is not a
                // SettingItemSeparatorGroup starts collapsed.
                var separator = new SeparatorTemplateViewController(this.BindedObject, text, separatorGroup != null ? (separatorGroup.ExpandedState.HasValue ? separatorGroup.ExpandedState.Value : separatorGroup.DefaultExpandedState) : false)
                {
                    ItemsEnabilitySettingName = separatorGroup?.ItemsEnabilitySettingName
                };
                separator.Initialize();
                separator.Populate();
                // The constructor may have received the group Key as its text, but the displayed
                // Text is set back to the group's own Text.
                separator.Text = kvp.Key.Text;
                // When the separator's enability toggle changes, the new state is written to the
                // group's setting named by ItemsEnabilitySettingName, but only if that setting is
                // a boolean or boolean switcher.
                separator.ItemsEnabilityChanged += t =>
                {
                    var item = kvp.Value.FirstOrDefault(v => v.Name == t.ItemsEnabilitySettingName);
                    if (item != null)
                    {
                        if (item is SettingItemBooleanSwitcher)
                            item.Value = t.ItemsEnability;
                        else if (item is SettingItemBoolean)
                            item.Value = t.ItemsEnability;
                    }
                };

                // The expanded state is stored back on the group, so the next populate restores
                // it.
                separator.ExpandedStateChanged += state => separatorGroup.ExpandedState = state;

                //if it is a first controller don't draw (hr) on the top
                if (!this.Controllers.Any())
                {
                    separator.LineVisible = false;
                }
                this.Controllers.Add(separator);

                // add controllers
                foreach (var setting in kvp.Value.OrderBy(c => c.SortIndex))
                {
                    // If the separator has no text, the setting goes into the container's own
                    // element rather than into the separator's inner container.
                    var viewController = this.CreateController(setting, 
                        string.IsNullOrEmpty(separator.Text) ? ElementId : separator.InnerContainerID);
                    // The setting that drives the group's enability is hidden, and its value sets
                    // the separator's toggle instead. A non-boolean value turns the toggle off.
                    if (!string.IsNullOrEmpty(separator.ItemsEnabilitySettingName) && viewController != null && setting.Name == separator.ItemsEnabilitySettingName)
                    {
                        viewController.Visible = false;

                        var itemsEnability = false;
                        if (setting.Value is bool temp)
                            itemsEnability = temp;

                        separator.ItemsEnability = itemsEnability;
                    }
                }
                // A separator is shown only while at least one of its group's settings is visible.
                separator.Visible = kvp.Value.Any(setting => setting.Visible);
            }

            this.Localize();
        }
        /// <summary>
        /// Returns null when the factory provides no controller for the setting, and that setting
        /// is then skipped. Otherwise the child is populated, subscribed to and tracked in
        /// Controllers, so Clear can later unsubscribe and dispose it.
        /// </summary>
        private SettingItemViewController CreateController(SettingItem setting, string rootElementId)
        {
            var viewController = SettingItemViewController.CreateController(this.BindedObject, setting, rootElementId, this.CustomFactory);
            if (viewController == null)
                return null;

            viewController.OwnerPlugin = this.OwnerPlugin;

            viewController.Populate();

            viewController.ValueChanged += this.Controller_ValueChanged;
            this.Controllers.Add(viewController);
            return viewController;
        }

        protected override void UpdateEnability()
        {
            // Each child, separators included, gets the container's enabled state.
            this.Controllers?.ForEach(c => { c.Enabled = this.Enabled; });
        }

        protected override void UpdateVisibility()
        {
            // Each child gets the container's visibility, overriding the visibility set for it
            // during populate.
            this.Controllers?.ForEach(c => { c.Visible = this.Visible; });
        }

        /// <summary>
        /// Builds two indexes over the expanded settings: parent name to child settings, and child
        /// name to parent settings. For example, if B's relation names parents A and C and only A
        /// exists, relations["A"] = [B] and valueRelations["B"] = [A], and C is ignored. Both
        /// dictionaries are cleared first, so each call fully replaces the previous index.
        /// </summary>
        private static void PopulateDepedenciesDictionaries(IList<SettingItem> settings, Dictionary<string, List<SettingItem>> relations, Dictionary<string, List<SettingItem>> valueRelations)
        {
            relations.Clear();
            valueRelations.Clear();

            var allSettings = settings.ExpandGroups().ToList();
            foreach (var setting in allSettings)
            {
                if (setting.Relation == null)
                    continue;

                //relations, where the item is a parent
                foreach (var parentName in setting.Relation.ParentSettingsNames)
                {
                    var parent = allSettings.GetItemByName(parentName);
                    if (parent == null)
                        continue;

                    //dictionary for enable/disable purposes
                    if (relations.TryGetValue(parent.Name, out var childs))
                        childs.Add(setting);
                    else
                        relations.Add(parent.Name, new List<SettingItem>() { setting });

                    //this dictionary is for value purposes (it is needed to get vlues from another controls)
                    if (valueRelations.TryGetValue(setting.Name, out var parentValues))
                        parentValues.Add(parent);
                    else
                        valueRelations.Add(setting.Name, new List<SettingItem>() { parent });
                }
            }

        }
        /// <summary>
        /// Relations are checked in both branches, so dependent settings react at once even when
        /// the value itself waits for an explicit apply.
        /// </summary>
        protected virtual void Controller_ValueChanged(ViewController viewController)
        {
            //save a value in keeper and check dependends
            if (viewController is SettingItemViewController settingController)
            {
                if (settingController.SettingItem?.ValueChangingBehavior == SettingItemValueChangingBehavior.Immediate)
                {
                    this.OnValueChanged(viewController);
                    CheckRelation(settingController.SettingItem, false);
                }
                else
                {
                    ProcessControllerValueChangedAsPending(settingController);
                    CheckRelation(settingController.SettingItem, false);
                }

            }
        }

        /// <summary>
        /// Only one property name is handled. It updates the visibility of the separator whose Key
        /// matches the item's group, following the same any-visible rule used in OnPopulate.
        /// </summary>
        private void SettingItem_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName != "PROPERTY_NAME_PLACEHOLDER")
                return;

            var settingItem = sender as SettingItem;
            if (settingItem == null || settingItem.SeparatorGroup == null)
                return;

            if (!this.settingFabricDictionary.TryGetValue(settingItem.SeparatorGroup, out var groupSettings))
                return;

            var separator = this.Controllers.OfType<SeparatorTemplateViewController>()
                .FirstOrDefault(s => s.Key == settingItem.SeparatorGroup.Key);
            if (separator != null)
                separator.Visible = groupSettings.Any(s => s.Visible);
        }
        #endregion Event handlers

        /// <summary>
        /// Re-evaluates each child of the given setting. Whenever a child's relation reports a
        /// change, that child's own children are checked recursively and
        /// SettingItemValueChangedByRelation is raised for it. The raw relations are used only when
        /// the displayed relations have no entry for the setting's name.
        /// </summary>
        protected void CheckRelation(SettingItem settingItem, bool isPopulating)
        {
            if (settingItem == null)
                return;

            if (this.settingRelations.TryGetValue(settingItem.Name, out var dependentSettings))
            {
                foreach (var s in dependentSettings)
                {
                    this.settingValueDependencies.TryGetValue(s.Name, out var parentSettings);
                    if (s.Relation.CheckRelation(s, settingItem, isPopulating, parentSettings.ToArray()))
                    {
                        this.CheckRelation(s, isPopulating);
                        this.InvokeSafelyOnSettingItemValueChangedByRelation(s);
                    }
                }
            }
            else if (this.settingRawRelations.TryGetValue(settingItem.Name, out var rawDependentSettings))
            {
                foreach (var s in rawDependentSettings)
                {
                    this.settingRawValueDependencies.TryGetValue(s.Name, out var parentSettings);
                    if (s.Relation.CheckRelation(s, settingItem, isPopulating, parentSettings.ToArray()))
                    {
                        this.CheckRelation(s, isPopulating);
                        this.InvokeSafelyOnSettingItemValueChangedByRelation(s);
                    }
                }
            }
        }

        /// <summary>
        /// Both relation indexes are emptied, and Clear detaches and disposes the child
        /// controllers, before base disposal.
        /// </summary>
        public override void Dispose()
        {
            this.settingRelations.Clear();
            this.settingValueDependencies.Clear();

            this.settingRawRelations.Clear();
            this.settingRawValueDependencies.Clear();

            this.Clear();

            base.Dispose();
        }

        public override void Focus()
        {
            // Focus goes to the first child, which may be a separator.
            this.Controllers?.FirstOrDefault()?.Focus();
        }

        public void Localize()
        {
            this.Controllers.ForEach(c => c.Localize());
        }

        /// <summary>
        /// Looks only at controllers of the requested type, so separators never match. Returns the
        /// first controller whose setting name equals the given name.
        /// </summary>
        public bool TryGetViewController<TController>(string settingItemName, out TController controller)
            where TController : SettingItemViewController
        {

            controller = this.Controllers.OfType<TController>()
                            .FirstOrDefault((TController c) => c.SettingItem.Name == settingItemName);


            return controller != null;
        }

        #region Protected

        protected virtual void Clear()
        {
            // Empties the container element in the HTML view before the child controllers are torn
            // down.
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.SetInnerHtml, string.Empty);

            foreach (var controller in this.Controllers)
            {
                controller.ValueChanged -= this.Controller_ValueChanged;

                controller.Dispose();
            }

            this.Controllers.Clear();
        }

        /// <summary>
        /// Applies pending changes for manually designated <see cref="SettingItemViewController">controllers</see>. A controller becomes manually designated once it has been passed to <see cref="ProcessControllerValueChangedAsPending(SettingItemViewController)"/> method.
        /// </summary>
        public void ApplyChangesForManualItems(bool isPopulating)
        {
            try
            {
                // Pending values are forwarded and relations are checked in insertion order.
                foreach (var c in this.PendingForApplyingItems)
                {
                    this.OnValueChanged(c);
                    this.CheckRelation(c.SettingItem, isPopulating);
                }

                this.PendingForApplyingItems.Clear();

                // After applying, the new values become the snapshot that a later cancel restores.
                this.SaveValues();

                this.PendingForApplyingItemsChanged?.Invoke();
            }
            catch (Exception ex)
            {
                // Exceptions are logged rather than propagated to the caller.
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Cancels pending changes for manually designated <see cref="SettingItemViewController">controllers</see>. A controller becomes manually designated once it has been passed to <see cref="ProcessControllerValueChangedAsPending(SettingItemViewController)"/> method.
        /// </summary>
        public void CancelChangesForManualItems()
        {
            try
            {
                foreach (var c in this.PendingForApplyingItems)
                {
                    // Only settings captured by SaveValues can be restored. A pending setting that
                    // was not visible when the snapshot was taken, or that is a group, keeps its
                    // current value.
                    if (this.setQuietly.TryGetValue(c.SettingItem.Name, out var val))
                    {
                        if (c.SettingItem.Value is IXElementSerialization setting
                            && val is XElement element)
                        {
                            // The saved element is wrapped in a root element before FromXElement
                            // is called, and the existing value object is updated in place rather
                            // than replaced.
                            var root = new XElement(StringConstants.ROOT_ELEMENT);
                            root.Add(element);

                            setting.FromXElement(root, new DeserializationInfo(GUISettingsItemsFabric.DesserrializationFabric));
                        }
                        else
                        {
                            c.SettingItem.Value = val;
                        }
                    }
                }

                this.PendingForApplyingItems.Clear();
                this.PendingForApplyingItemsChanged?.Invoke();

                // Assigning the current list makes the setter copy it into a new list, which
                // rebinds handlers, rebuilds the relations, repopulates the controllers and takes
                // a new snapshot.
                this.Settings = this.Settings;

            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// The same controller is queued only once, but the change event is raised on every call.
        /// </summary>
        private void ProcessControllerValueChangedAsPending(SettingItemViewController controller)
        {
            if (!this.PendingForApplyingItems.Contains(controller))
                this.PendingForApplyingItems.Add(controller);

            this.PendingForApplyingItemsChanged?.Invoke();
        }
        /// <summary>
        /// Snapshots the visible, non-group top-level settings by name. Values that support XML
        /// serialization are stored as XElement, so later in-place changes to the value object do
        /// not alter the snapshot.
        /// </summary>
        private void SaveValues()
        {
            this.setQuietly.Clear();

            foreach (var setting in this.Settings)
            {
                if (setting.VisibilityMode == VisibilityMode.Visible && setting is not SettingItemGroup)
                {
                    if (setting.Value is IXElementSerialization vef)
                        setQuietly[setting.Name] = vef.ToXElement();
                    else
                        setQuietly[setting.Name] = setting.Value;
                }
            }
        }
        private void InvokeSafelyOnSettingItemValueChangedByRelation(SettingItem settingItem)
        {
            // Uses InvokeSafely to raise the event for the setting whose value a relation changed.
            this.SettingItemValueChangedByRelation?.InvokeSafely(settingItem);
        }
        #endregion Protected

        #region Private

        private IList<SettingItem> settings;
        /// <summary>
        /// Starts as an empty list, so the AllAvailableSettings setter can clear it when given
        /// null.
        /// </summary>
        private IList<SettingItem> allAvailableSettings = new List<SettingItem>();

        /// <summary>
        /// Keyed by parent setting name, and lists the displayed settings whose relations name that
        /// parent.
        /// </summary>
        private readonly Dictionary<string, List<SettingItem>> settingRelations;
        /// <summary>
        /// Keyed by child setting name, and lists that child's parent settings, which are passed to
        /// its relation check.
        /// </summary>
        private readonly Dictionary<string, List<SettingItem>> settingValueDependencies;

        /// <summary>
        /// The same two indexes built from AllAvailableSettings, used when a setting has no
        /// displayed dependents.
        /// </summary>
        private readonly Dictionary<string, List<SettingItem>> settingRawRelations;
        private readonly Dictionary<string, List<SettingItem>> settingRawValueDependencies;

        protected readonly List<TemplateViewController> Controllers;

        /// <summary>
        /// Controllers whose settings do not apply immediately, waiting for an apply or cancel.
        /// </summary>
        private readonly List<SettingItemViewController> pendingForApplyingItems;

        /// <summary>
        /// Holds setting values by name, as taken by SaveValues, which CancelChangesForManualItems
        /// restores.
        /// </summary>
        private Dictionary<string, object> setQuietly;


        /// <summary>
        /// Assigned on each populate, and maps each separator group to its displayed settings for
        /// the visibility updates in SettingItem_PropertyChanged.
        /// </summary>
        private SortedDictionary<ISettingsGroup, IList<SettingItem>> settingFabricDictionary;


        #endregion Private
    }
}
