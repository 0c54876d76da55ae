/*
 * Shows a settings window for one object that exposes a list of setting items. The items are
 * sorted into a cache keyed by their group, each root group becomes a sidebar entry, and the items
 * of the selected entry go to a container controller that renders and edits them in the embedded
 * browser. Initialize must run before Populate, because it creates the container and buttons that
 * Populate and the handlers use. An edit is either committed at once to the object or kept pending
 * until the user applies or cancels it. Selecting another group, closing the window or
 * repopulating first asks what to do with pending items.
 */
extern alias Host;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Styles;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SettingsScreenPlugin
{

    public class SettingsScreenPlugin : Plugin
    {
        /// <summary>
        /// The object whose Settings are read by Populate and written back when a value is
        /// committed. Populate returns right after clearing when none is passed, so the cache and
        /// sidebar stay empty.
        /// </summary>
        private ICustomizable customizable;
        /// <summary>
        /// Set only when the customizable is a PluginSettingsMerger. When that plugin raises
        /// BeforeDispose, this screen saves separator states and closes.
        /// </summary>
        private IPlugin sourcePlugin;
        /// <summary>
        /// Maps a group to the visible items that name it as their VisualGroup, or as their Group
        /// in the fallback pass. A key can be a nested group, while the sidebar is built from root
        /// groups only.
        /// </summary>
        private Dictionary<ISettingsGroup, IList<SettingItem>> settingsByGroupCache = new Dictionary<ISettingsGroup, IList<SettingItem>>();
        private SettingItemContainerViewController settingsContainer;
        /// <summary>
        /// One controller per root group, in SortIndex order. Clear disposes and empties them
        /// before each rebuild.
        /// </summary>
        private List<GroupViewController> groupControllers = new List<GroupViewController>();
        private List<SettingItemViewController> settingsControllers = new List<SettingItemViewController>();
        /// <summary>
        /// Items found with no group while the cache is filled. Populate moves them under the
        /// default group. When it creates a new cache entry for them, it stores this same list
        /// instance as the value.
        /// </summary>
        private List<SettingItem> itemsWithoutGroup = new List<SettingItem>();
        /// <summary>
        /// Backing field for SelectedGroup. Clear does not reset it, so after a rebuild it can
        /// still point to a disposed controller until a new group is assigned.
        /// </summary>
        private GroupViewController selectedGroup;
        private ButtonViewController addColumnButton;
        private ButtonViewController applyChangesButton;
        private ButtonViewController cancelChangesButton;
        private SetAsDefaultButtonManager setAsDefaultButton;
        /// <summary>
        /// Mirrors whether the "setDefault" class is on the panel element.
        /// </summary>
        private bool screenFooterVisibility = false;
        /// <summary>
        /// A localization key, not display text. Both the lookup of an existing group and the new
        /// group use its translated form loc._(DEFAULT_GROUP), so the text match works in any
        /// language.
        /// </summary>
        private static readonly string DEFAULT_GROUP = loc.key("View");



        private const string ID_GROUPS_CONTAINER = "groups_container";
        private const string ID_SETTINGS_CONTAINER = "settings_container";
        private const string ID_SIDEBAR_FOOTER = "sidebar_footer";


        /// <summary>
        /// Describes the window: header shown, centred on screen, resizable only in height, no
        /// maximize button.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            PluginInfo info = new PluginInfo
            {
                Name = "SettingsScreenPlugin",
                Title = "Settings",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    HeaderVisible = true,

                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
                    ResizeMode = NativeResizeMode.OnlyHeight,
                    AllowMaximizeButton = false,
                }
            };

            return info;
        }

        /// <summary>
        /// Used when the sidebar is shown, that is, when there are two or more root groups.
        /// </summary>
        public override Size DefaultSize
        {
            get => new Size(804, 486);
        }

        /// <summary>
        /// Used when there are fewer than two root groups and the sidebar is hidden. It keeps the
        /// same height and drops the sidebar width.
        /// </summary>
        public Size DefaultMiniSize
        {
            get => new Size(572, 486);
        }

        private GroupViewController SelectedGroup
        {
            get => selectedGroup;
            // Assigning the current value returns early, so nothing is re-rendered. Otherwise the
            // Selected flag moves from the old controller to the new one, and the container
            // receives the new group's cached items.
            set
            {
                if (selectedGroup == value)
                    return;

                if (selectedGroup != null)
                    selectedGroup.Selected = false;

                selectedGroup = value;

                if (selectedGroup != null)
                    selectedGroup.Selected = true;

                IList<SettingItem> settingItems = null;
                if (SelectedGroup != null)
                    this.settingsByGroupCache.TryGetValue(SelectedGroup.SettingsGroup, out settingItems);
                // The container gets a fresh copy of the cached list, so changes it makes to its
                // list do not alter the cache. A null group, or a group with no cache entry,
                // passes null and empties the container.
                this.PopulateSettingItemsHTML(settingItems == null ? null : new List<SettingItem>(settingItems));
            }
        }

        private bool ScreenFooterVisibility
        {
            get => screenFooterVisibility;
            set
            {
                screenFooterVisibility = value;
                // The HTML is updated on every assignment, even when the value has not changed.
                this.Window.Browser.UpdateHtml("panel", value ? HtmlAction.AddClass : HtmlAction.RemoveClass, "setDefault");
            }
        }

        public SettingsScreenPlugin()
        {
            this.settingsByGroupCache = new Dictionary<ISettingsGroup, IList<SettingItem>>();
            this.groupControllers = new List<GroupViewController>();
            this.settingsControllers = new List<SettingItemViewController>();
            this.itemsWithoutGroup = new List<SettingItem>();
        }

        /// <summary>
        /// Subscribes to the window's native closing event, fixes the width, and sets the minimum
        /// height to 474. It also creates the settings container and all buttons bound to their
        /// element ids. The add-column button is created hidden.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            this.Window.ClosingNative += Window_ClosingNative;
            this.Window.DisableWidthResizing = true;
            this.Window.MinHeight = 474;

            this.settingsContainer = new SettingItemContainerViewController(Window.Browser, ID_SETTINGS_CONTAINER);
            // Changes to the pending list toggle the apply/cancel footer. A direct value change
            // and a change caused by a related item both end in SettingItemValueChanged, which
            // commits the item.
            this.settingsContainer.PendingForApplyingItemsChanged += this.SettingsContainer_NeedToApplyManuallyItemsChanged;
            this.settingsContainer.ValueChanged += this.Container_ValueChanged;
            this.settingsContainer.SettingItemValueChangedByRelation += SettingItemValueChanged;

            this.addColumnButton = new ButtonViewController(Window.Browser, "add_column_button");
            this.addColumnButton.Initialize();
            this.addColumnButton.Click += this.AddColumnButton_Click;
            this.addColumnButton.Visible = false;

            this.applyChangesButton = new ButtonViewController(Window.Browser, "apply_changes_button");
            this.applyChangesButton.Initialize();
            this.applyChangesButton.Click += this.ApplyChangesButton_Click;

            this.cancelChangesButton = new ButtonViewController(Window.Browser, "cancel_changes_button");
            this.cancelChangesButton.Initialize();
            this.cancelChangesButton.Click += this.CancelChangesButton_Click;

            // Wraps two "set as" buttons, one in the sidebar and one in the body footer, and
            // raises a single Click for either.
            this.setAsDefaultButton = new SetAsDefaultButtonManager(Window.Browser);
            this.setAsDefaultButton.Initialize();
            this.setAsDefaultButton.Populate();
            this.setAsDefaultButton.Click += SetAsDefaultButton_Click;
        }

        /// <summary>
        /// Rebuilds the whole screen from the parameters. It clears the old state, groups the
        /// items, resolves ungrouped ones and restores separators. Then it builds and sorts the
        /// group controllers, selects a group, and passes settings, title and command to the
        /// container. Passing null args works: every parameter lookup becomes null.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            this.Clear();
            this.Window.Browser.UpdateHtml(ID_GROUPS_CONTAINER, HtmlAction.Clear, string.Empty);
            this.customizable = args?.GetParam(PluginParameterKeys.ICUSTOMIZABLE) as ICustomizable;

            // This runs before the null check. With no customizable it changes nothing, and the
            // footer stays hidden as Clear left it.
            UpdateScreenFooterVisibility();

            var pathToSelectedGroup = args?.GetParam(PluginParameterKeys.PARAMETER) as string;

            if (this.customizable == null)
                return;

            // The old subscription is removed first, so calling Populate repeatedly never stacks
            // BeforeDispose handlers or keeps an earlier plugin attached.
            if (this.customizable is PluginSettingsMerger settingsMerger)
            {
                if (this.sourcePlugin != null)
                    this.sourcePlugin.BeforeDispose -= this.SourcePluginOnClose;
                this.sourcePlugin = settingsMerger.Plugin;
                this.sourcePlugin.BeforeDispose += this.SourcePluginOnClose;
            }

            var settings = this.customizable.Settings;
            // This runs before the cache is filled, so the grouping below sees whatever it changes
            // on the settings.
            if (this.customizable is ICustomizableVisualGroups customizableVisualGroups)
                customizableVisualGroups.ProcessSettingsVisualGroups(settings);

            // Items are grouped by VisualGroup first. If no item has one, the cache is empty, so
            // the ungrouped list from that pass is discarded and the items are regrouped by Group.
            // For example, three items with only Group set leave the cache empty and
            // itemsWithoutGroup at 3; after the retry the cache holds their Groups.
            this.FillSettingsCacheByGroup(settings, true);
            if (this.settingsByGroupCache.Count == 0)
            {
                this.itemsWithoutGroup.Clear();
                this.FillSettingsCacheByGroup(settings, false);
            }

            var settingGroupsList = new List<ISettingsGroup>();

            // Nested groups are reduced to their root, and each root is added once. Duplicates are
            // found with Contains, which uses the group's equality.
            foreach (ISettingsGroup settingsGroup in this.settingsByGroupCache.Keys)
            {
                ISettingsGroup inParentGroup = this.GetRootGroup(settingsGroup);
                if (!settingGroupsList.Contains(inParentGroup))
                    settingGroupsList.Add(inParentGroup);
            }

            // Ungrouped items join the root whose Text equals the translated default name. If no
            // root has that name, a new visual group with SortIndex 0 is created, and only then is
            // each item's VisualGroup pointed at it. The items are then appended to that group's
            // cache entry, or become a new entry.
            if (itemsWithoutGroup.Count > 0)
            {
                ISettingsGroup defaultGroup = settingGroupsList.FirstOrDefault(g => g.Text == loc._(DEFAULT_GROUP));
                if (defaultGroup == null)
                {
                    defaultGroup = new SettingItemVisualGroup(loc._(DEFAULT_GROUP), 0);
                    foreach (SettingItem item in itemsWithoutGroup)
                    {
                        item.VisualGroup = (SettingItemVisualGroup)defaultGroup;
                    }
                    settingGroupsList.Add(defaultGroup);
                }
                if (this.settingsByGroupCache.TryGetValue(defaultGroup, out IList<SettingItem> settingsItemsList))
                {
                    settingsItemsList.AddRange(itemsWithoutGroup);
                }
                else
                {
                    settingsByGroupCache.Add(defaultGroup, itemsWithoutGroup);
                }
            }

            // Runs after grouping and before any controller is built, so stored expanded states
            // are set on the items before they are shown.
            RestoreSeparatorsState(settings);

            // OrderBy is stable, so groups with equal SortIndex keep the order in which they were
            // found.
            settingGroupsList = settingGroupsList
                .OrderBy(g => g.SortIndex)
                .ToList();

            // This local shadows the field. It holds the controller matching the requested path
            // until the loop ends.
            GroupViewController selectedGroup = null;
            foreach (ISettingsGroup group in settingGroupsList)
            {
                var controller = new GroupViewController(this.Window.Browser, ID_GROUPS_CONTAINER, group);
                controller.Initialize();
                controller.Populate();
                controller.Localize();
                controller.MouseUp += this.GroupController_MouseUp;
                // A non-empty arg is stored under PARAMETER so the rebuild selects that path; with
                // null args the arg is dropped. Pending items are applied or cancelled according
                // to the action's type. With any other type the user is asked, and the rebuild
                // then happens only inside the callback.
                controller.RequestRepopulate += delegate (GroupActionInfo GroupActionInfo, string arg)
                {
                    if (!string.IsNullOrEmpty(arg))
                    {
                        args?.Add(PluginParameterKeys.PARAMETER, arg);
                    }

                    if (settingsContainer.PendingForApplyingItems.Count > 0)
                    {
                        switch (GroupActionInfo.ManualChangesApplyingType)
                        {
                            case ManualChangesApplyingType.ApplyChanges:
                                settingsContainer.ApplyChangesForManualItems(false);
                                break;
                            case ManualChangesApplyingType.CancelChanges:
                                settingsContainer.CancelChangesForManualItems();
                                break;
                            default:
                                // The case returns right after showing the box. Yes applies and No
                                // cancels the pending items, and both then repopulate; any other
                                // answer leaves the screen as it is.
                                AskIfHaveChanges((result)=>
                                {
                                    if(result == MessageBoxResult.Yes)
                                    {
                                        settingsContainer.ApplyChangesForManualItems(false);
                                    }
                                    else if(result == MessageBoxResult.No)
                                    {
                                        settingsContainer.CancelChangesForManualItems();
                                    }
                                    else
                                        return;

                                    Populate(args);
                                });
                                return;
                        }
                    }

                    Populate(args);
                };

                // The count is the same on every pass of the loop, so each pass sets the same
                // layout. With zero groups the loop never runs and the layout is left untouched.
                if (settingGroupsList.Count < 2)
                {
                    this.Window.Browser.UpdateHtml("panel", HtmlAction.RemoveClass, "sidebar");
                    this.Window.Size = DefaultMiniSize;
                }
                else
                {
                    this.Window.Browser.UpdateHtml("panel", HtmlAction.AddClass, "sidebar");
                    this.Window.Size = DefaultSize;
                }

                groupControllers.Add(controller);

                // The path is matched against this controller's subtree. A match in a later group
                // replaces an earlier one, so the last match wins.
                var groupControllerBySelectedSettingItem = controller.GetControllerByText(pathToSelectedGroup);
                if (groupControllerBySelectedSettingItem != null)
                    selectedGroup = groupControllerBySelectedSettingItem;

                // Groups whose collapse behaviour is TwoColumnCollapsed start collapsed.
                if (group is ISettingsGroupCollapseBehaviour settingsGroupCollapseBehaviour &&
                    settingsGroupCollapseBehaviour.CollapseBehaviour == SettingsGroupCollapseBehaviour.TwoColumnCollapsed)
                {
                    controller.Collapsed = true;
                }
            }

            // Without a path match, the first group is selected. Its parent controllers are then
            // expanded so the selected entry can be seen.
            this.SelectedGroup = selectedGroup ?? this.groupControllers.FirstOrDefault();
            this.SelectedGroup?.UncollapseParentControllers();

            // Needed because with no controllers SelectedGroup is set to null. If the field was
            // already null, the setter returns early and would leave stale items in the container.
            if (settingGroupsList.Count == 0)
            {
                this.PopulateSettingItemsHTML(null);
            }

            // Kept so separator states can be saved back on window close or when the source plugin
            // disposes.
            settingsContainer.AllAvailableSettings = settings;

            this.CustomTitle = args?.GetParam(PluginParameterKeys.TITLE) as string;
            if (args?.TryGetValue(PluginParameterKeys.COMMAND, out ICommand command) ?? false)
            {
                this.settingsContainer.Command = command;
            }

            Window.Browser.UpdateHtml(ID_SETTINGS_CONTAINER, HtmlAction.Enable, "true");
            return;

        }

        /// <summary>
        /// Saves separator states from every available setting before closing this window.
        /// </summary>
        private void SourcePluginOnClose(Plugin plugin)
        {
            this.UpdateExpandedSeparators(settingsContainer.AllAvailableSettings);

            base.OnWindowClose();
        }

        public override void Localize()
        {
            base.Localize();
            this.groupControllers.ForEach(c => c.Localize());
        }

        /// <summary>
        /// Clear disposes the group controllers first. Then every event subscription this plugin
        /// made on the window, the set-as-default buttons and the source plugin is removed before
        /// the base dispose.
        /// </summary>
        public override void Dispose()
        {
            Clear();
            this.Window.ClosingNative -= Window_ClosingNative;
            settingsContainer.Dispose();
            addColumnButton.Dispose();
            if (setAsDefaultButton != null)
            {
                setAsDefaultButton.Click -= SetAsDefaultButton_Click;
                setAsDefaultButton.Dispose();
            }

            if (this.sourcePlugin != null)
            {
                this.sourcePlugin.BeforeDispose -= this.SourcePluginOnClose;
            }

            base.Dispose();
        }


        private void Window_ClosingNative(NativeCancelEventArgs obj)
        {
            // Separator states are saved on every close attempt, including one that is cancelled
            // below.
            UpdateExpandedSeparators(settingsContainer.AllAvailableSettings);

            if (settingsContainer.PendingForApplyingItems.Count > 0)
            {
                // Yes or No resolves the pending items and then closes the window again with
                // ManualClose. Cancel leaves the window open with its pending items.
                AskIfHaveChanges((result) =>
                {
                    switch (result)
                    {
                        case MessageBoxResult.Yes:
                            {
                                this.settingsContainer.ApplyChangesForManualItems(false);
                                Window.Close(PluginClosingContext.ManualClose);
                                break;
                            }
                        case MessageBoxResult.No:
                            {
                                this.settingsContainer.CancelChangesForManualItems();
                                Window.Close(PluginClosingContext.ManualClose);
                                break;
                            }
                        case MessageBoxResult.Cancel:
                            {
                                break;
                            }
                    }
                });

                // The close is cancelled before the answer is known; the callback alone decides
                // whether to close.
                obj.Cancel = true;
                return;
            }
        }

        /// <summary>
        /// Switching groups with pending items asks first. Yes applies and No discards, and both
        /// then select the clicked group; Cancel keeps the current group and its pending items.
        /// </summary>
        private void GroupController_MouseUp(ViewController viewController, EventArgs e)
        {
            if (viewController is GroupViewController group)
            {
                if (settingsContainer.PendingForApplyingItems.Count > 0)
                {
                    this.AskIfHaveChanges((result) =>
                    {
                        switch (result)
                        {
                            case MessageBoxResult.Yes:
                                {
                                    this.settingsContainer.ApplyChangesForManualItems(false);
                                    this.GroupController_MouseUpAction(group);
                                    break;
                                }
                            case MessageBoxResult.No:
                                {
                                    this.settingsContainer.CancelChangesForManualItems();
                                    this.GroupController_MouseUpAction(group);
                                    break;
                                }
                            case MessageBoxResult.Cancel:
                                break;
                        }
                    });

                    return;
                }
                else
                {
                    GroupController_MouseUpAction(group);
                }
            }
        }

        /// <summary>
        /// Clicking the group that is already selected does not re-render, because the setter
        /// returns early. For an auto-collapse group it still toggles Collapsed: clicking it twice
        /// collapses it and then expands it again.
        /// </summary>
        private void GroupController_MouseUpAction(GroupViewController group)
        {
            this.SelectedGroup = group;
            if (SelectedGroup != null && group.IsNeedAutoCollapse)
            {
                this.SelectedGroup.Collapsed = !this.SelectedGroup.Collapsed;
            }
        }





        /// <summary>
        /// The owner is set before Settings, so the container has its owner by the time it renders
        /// the items.
        /// </summary>
        private void PopulateSettingItemsHTML(IList<SettingItem> settingItems)
        {
            this.settingsContainer.OwnerPlugin = this;
            this.settingsContainer.Settings = settingItems;
        }



        private void Container_ValueChanged(ViewController viewController)
        {
            if (viewController is SettingItemViewController settingItemViewController)
            {
                this.SettingItemValueChanged(settingItemViewController.SettingItem);
            }
        }

        /// <summary>
        /// RestoreGroupsNesting yields a hierarchy for the changed item. It is assigned as a
        /// one-element list, so only that branch is sent to the customizable, and the assignment
        /// runs inside InvokeActionWithReason with the CommitValue reason.
        /// </summary>
        private void SettingItemValueChanged(SettingItem item)
        {
            SettingItem hierarchy = item.RestoreGroupsNesting();
            item.InvokeActionWithReason(SettingItemValueChangingReason.CommitValue, () =>
            {
                this.customizable.Settings = new List<SettingItem>() { hierarchy };
            });
        }

        /// <summary>
        /// While items are pending, the apply/cancel footer is shown and the set-as-default footer
        /// is hidden. When the count drops to zero, only the apply/cancel footer is hidden; the
        /// apply and cancel handlers restore the set-as-default footer.
        /// </summary>
        private void SettingsContainer_NeedToApplyManuallyItemsChanged()
        {
            if (settingsContainer.PendingForApplyingItems.Count > 0)
            {
                Window.Browser.UpdateHtml(ID_SETTINGS_CONTAINER, HtmlAction.AddClass, "withButtons");
                Window.Browser.UpdateHtml("sidebar_footer_new", HtmlAction.RemoveClass, "none");
                ScreenFooterVisibility = false;
            }
            else
            {
                Window.Browser.UpdateHtml("sidebar_footer_new", HtmlAction.AddClass, "none");
                Window.Browser.UpdateHtml(ID_SETTINGS_CONTAINER, HtmlAction.RemoveClass, "withButtons");
            }
        }

        private void AddColumnButton_Click(object sender, EventArgs eventArgs)
        {
            
        }

        /// <summary>
        /// Applies the pending items without the flag, then re-evaluates whether the set-as-default
        /// footer fits the current customizable.
        /// </summary>
        private void ApplyChangesButton_Click(object sender, EventArgs eventArgs)
        {
            settingsContainer?.ApplyChangesForManualItems(false);
            UpdateScreenFooterVisibility();
        }

        /// <summary>
        /// Discards the pending items, then re-evaluates the set-as-default footer the same way
        /// Apply does.
        /// </summary>
        private void CancelChangesButton_Click(object sender, EventArgs eventArgs)
        {
            settingsContainer?.CancelChangesForManualItems();
            UpdateScreenFooterVisibility();
        }

        /// <summary>
        /// An ISaveAsTemplate customizable gets a context menu with default/template actions and
        /// one submenu per saved template. Any other ISetAsDefault customizable is set as default
        /// straight away. Anything else, or no customizable, does nothing.
        /// </summary>
        private void SetAsDefaultButton_Click()
        {
            if (customizable != null)
            {
                if (customizable is ISaveAsTemplate saveAsTemplate)
                {
                    var menu = new NativeContextMenu()
                    {
                        Items = new List<NativeMenuItem>
                        {
                            new NativeMenuItem()
                            {
                                // This cast yields null unless the customizable also implements
                                // ISetAsDefault, and then choosing the item does nothing.
                                Text = loc._("Set as default"),
                                Action = (i) => (saveAsTemplate as ISetAsDefault)?.SetAsDefault()
                            },

                            new NativeMenuItem()
                            {
                                Text = loc._("Save as template"),
                                Action = (i) => saveAsTemplate.SaveAsTemplate()
                            }
                        }
                    };

                    // A separator and the per-template submenus are added only when at least one
                    // template exists. Each action reads its template from the menu item's Tag and
                    // returns if that is not an IChartObjectTemplate.
                    if (saveAsTemplate.AvailableTemplates.Any())
                    {
                        menu.Items.Add(new NativeMenuSeparator());
                        
                        foreach(var template in saveAsTemplate.AvailableTemplates)
                        {
                            menu.Items.Add(new NativeMenuItem()
                            {
                                Text = template.Name,

                                Items = new List<NativeMenuItem>()
                                {
                                    new NativeMenuItem()
                                    {
                                        Text = loc._("Apply"),
                                        Tag = template,
                                        Action = (i) =>
                                        {
                                            if(!(i.Tag is IChartObjectTemplate templateToApply))
                                            {
                                                return;
                                            }

                                            saveAsTemplate.ApplyTemplate(templateToApply);
                                            // After the template is applied, the screen is rebuilt
                                            // on the window's thread with the same customizable
                                            // and title. No PARAMETER or COMMAND is passed, so no
                                            // path is requested and no command is set.
                                            this.Window.Invoke(() => this.Populate(new PluginParameters().Add(PluginParameterKeys.ICUSTOMIZABLE, saveAsTemplate)
                                                 .Add(PluginParameterKeys.TITLE, this.CustomTitle)));
                                        }
                                    },

                                    new NativeMenuItem()
                                    {
                                        Text = loc._("Rename"),
                                        Tag = template,
                                        Action = (i) =>
                                        {
                                            if(!(i.Tag is IChartObjectTemplate templateToRename))
                                            {
                                                return;
                                            }

                                            // Only the template is renamed here; the menu and the
                                            // screen are not rebuilt.
                                            saveAsTemplate.RenameTemplate(templateToRename);
                                        }
                                    },

                                    new NativeMenuItem()
                                    {
                                        Text = loc._("Remove"),
                                        Tag = template,
                                        Action = (i) =>
                                        {
                                            if(!(i.Tag is IChartObjectTemplate templateToRemove))
                                            {
                                                return;
                                            }

                                            saveAsTemplate.RemoveTemplate(templateToRemove);
                                        }
                                    }
                                }
                            });
                        }
                    }
                    ShowContextMenu(menu);
                    return;
                }
                
                if (customizable is ISetAsDefault setAsDefault)
                {
                    setAsDefault.SetAsDefault();
                    return;
                }
            }
        }


        /// <summary>
        /// Resets grouping state and the footer flag. It does not touch selectedGroup, the
        /// container, sourcePlugin or the buttons.
        /// </summary>
        private void Clear()
        {
            settingsByGroupCache.Clear();
            foreach (GroupViewController groupViewController in groupControllers)
                groupViewController.Dispose();

            groupControllers.Clear();
            itemsWithoutGroup.Clear();
            ScreenFooterVisibility = false;

        }

        /// <summary>
        /// Walks the tree depth-first, descending into a group whose Value is a list of items. A
        /// separator whose path is stored in ExpandedSeparators is set to expanded. No state is
        /// ever set to collapsed here, so items not found keep their current state.
        /// </summary>
        private void RestoreSeparatorsState(IList<SettingItem> settings)
        {
            if (settings == null)
                return;

            foreach (SettingItem item in settings)
            {
                if (item is SettingItemGroup group)
                {
                    if (item.Value is IList<SettingItem> subSettings)
                    {
                        this.RestoreSeparatorsState(subSettings);
                        continue;
                    }
                }

                if (item.SeparatorGroup != null)
                {
                    if (Host::TradingPlatform.PresentationLayer.Application.Instance.SettingsManager.ExpandedSeparators.Contains(GenerateSeparatorPath(item)))
                    {
                        item.SeparatorGroup.ExpandedState = true;
                    }
                }
            }
        }

        /// <summary>
        /// Saves the tree's separator states back by path. An explicit false removes the path and
        /// an explicit true adds it; a null state leaves the stored set unchanged. Groups are
        /// walked as in RestoreSeparatorsState.
        /// </summary>
        private void UpdateExpandedSeparators(IList<SettingItem> settings)
        {
            if (settings == null)
                return;

            foreach (SettingItem item in settings)
            {
                if (item is SettingItemGroup group)
                {
                    if (item.Value is IList<SettingItem> subSettings)
                    {
                        this.UpdateExpandedSeparators(subSettings);
                        continue;
                    }
                }

                if (item.SeparatorGroup != null)
                {
                    var expandedSeparators = Host::TradingPlatform.PresentationLayer.Application.Instance.SettingsManager.ExpandedSeparators;
                    var path = GenerateSeparatorPath(item);
                    if (expandedSeparators.Contains(path))
                    {
                        if (item.SeparatorGroup.ExpandedState.HasValue && !item.SeparatorGroup.ExpandedState.Value)
                        {
                            expandedSeparators.Remove(path);
                        }
                    }
                    else
                    {
                        if (item.SeparatorGroup.ExpandedState.HasValue && item.SeparatorGroup.ExpandedState.Value)
                        {
                            expandedSeparators.Add(path);
                        }
                    }
                }
            }
        }

        private string GenerateSeparatorPath(SettingItem setting)
        {
            // VisualGroup is preferred over Group, matching the first grouping pass; with neither
            // set, the prefix is empty.
            var group = setting.VisualGroup ?? setting.Group;
            string path = string.Empty;

            if (group != null)
            {
                path = group.Text;
            }

            // The path is the group text, "&", then the separator text. For example, group
            // "Colors" with separator "Lines" gives "Colors&Lines", and with no group it gives
            // "&Lines". The cast assumes SeparatorGroup is a SettingItemVisualGroup.
            return path + "&" + ((SettingItemVisualGroup)setting.SeparatorGroup).Text;
        }

        /// <summary>
        /// Skips hidden items and items not allowed to be shown, and flattens nested groups
        /// recursively. A group that allows being empty and has no children is kept as an item
        /// itself. Each remaining item goes under its chosen group, or into itemsWithoutGroup.
        /// </summary>
        private void FillSettingsCacheByGroup(IList<SettingItem> settings, bool useVisualGroup = true)
        {
            if (settings == null)
                return;

            foreach (SettingItem item in settings)
            {
                if (loc.IsHidden(item.Text))
                    continue;

                if (item.Type == SettingItemType.Group)
                {
                    // Recursion happens unless the group allows being empty and its child list has
                    // a count of zero. In that case the group falls through and is cached like a
                    // normal item.
                    if (!(((SettingItemGroup)item).AllowCreateEmptyGroup && ((List<SettingItem>)item.Value).Count == 0))
                    {
                        this.FillSettingsCacheByGroup(item.Value as IList<SettingItem>, useVisualGroup);
                        continue;
                    }
                }

                if (!item.IsVisualizationAllowed)
                    continue;

                var visualGroup = useVisualGroup
                    ? item.VisualGroup
                    : item.Group;
                if (visualGroup != null)
                {
                    if (settingsByGroupCache.TryGetValue(visualGroup, out var items))
                    {
                        items.Add(item);
                    }
                    else
                    {
                        settingsByGroupCache.Add(visualGroup, new List<SettingItem>() { item });
                    }
                }
                else
                {
                    itemsWithoutGroup.Add(item);
                }
            }
        }

        /// <summary>
        /// Follows ParentGroup upward and returns the topmost group; a group with no parent is its
        /// own root.
        /// </summary>
        private ISettingsGroup GetRootGroup(ISettingsGroup group)
        {
            if (group.ParentGroup != null)
                return this.GetRootGroup(group.ParentGroup);

            return group;
        }

        /// <summary>
        /// Shows a Yes/No/Cancel box about unsaved changes and passes the user's choice to the
        /// given callback.
        /// </summary>
        private void AskIfHaveChanges(MessageBoxCallback processResult)
        {
            MessageBoxParameters messageBoxParameters = new MessageBoxParameters
            {
                Message = loc._("You have unsaved changes. Do you want to apply them?"),
                Buttons = MessageBoxButton.Yes | MessageBoxButton.No | MessageBoxButton.Cancel,
                Callback = processResult
            };

            Host::TradingPlatform.PresentationLayer.Application.Instance.Notifications.ShowMessageBox(messageBoxParameters);
        }

        /// <summary>
        /// The footer shows when the customizable supports setting as default or saving templates.
        /// With no customizable, the current visibility is kept.
        /// </summary>
        private void UpdateScreenFooterVisibility()
        {
            if (customizable != null)
            {
                ScreenFooterVisibility = customizable is ISetAsDefault || customizable is ISaveAsTemplate;
            }
        }

        /// <summary>
        /// Both buttons forward their clicks to the single Click event. Initialize, Populate and
        /// Dispose act on both buttons together.
        /// </summary>
        private class SetAsDefaultButtonManager
        {
            private ButtonViewController setAsDefaultOnSidebar;
            private ButtonViewController setAsDefaultOnFooter;
            private IHTMLNativeControl browser;
            public event Action Click;

            public SetAsDefaultButtonManager(IHTMLNativeControl browser)
            {
                this.browser = browser;
                setAsDefaultOnSidebar = new ButtonViewController(browser, "sidebar_set_as");
                setAsDefaultOnFooter = new ButtonViewController(browser, "bodyfooter_set_as");

                setAsDefaultOnFooter.Click += SetAsDefaultOnFooter_Click;
                setAsDefaultOnSidebar.Click += SetAsDefaultOnSidebar_Click;
            }

            private void SetAsDefaultOnSidebar_Click(object sender, EventArgs e)
            {
                Click?.Invoke();
            }

            private void SetAsDefaultOnFooter_Click(object sender, EventArgs e)
            {
                Click?.Invoke();
            }

            internal void Initialize()
            {
                setAsDefaultOnSidebar.Initialize();
                setAsDefaultOnFooter.Initialize();
            }

            internal void Populate()
            {
                setAsDefaultOnSidebar.Populate();
                setAsDefaultOnFooter.Populate();
            }

            internal void Dispose()
            {
                if (this.setAsDefaultOnFooter != null)
                {
                    this.setAsDefaultOnFooter.Click -= SetAsDefaultOnFooter_Click;
                    this.setAsDefaultOnFooter.Dispose();
                }

                if (this.setAsDefaultOnSidebar != null)
                {
                    this.setAsDefaultOnSidebar.Click -= SetAsDefaultOnSidebar_Click;
                    this.setAsDefaultOnSidebar.Dispose();
                }
            }
        }
    }

}
