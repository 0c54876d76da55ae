/*
 * Runs the Strategies window: a filterable tree of predefined option strategies and a detail panel
 * with the chosen strategy's name, structure, description, image and applicable expirations.
 * Initialize creates the HTML view controllers and the unfiltered tree. Populate then takes the
 * add callback, the allowed expiration dates and a symbol whose connection gates the footer
 * buttons, and selects the first cached strategy. Typing in the filter triggers a debounced tree
 * rebuild. Clicking a leaf looks its strategy up in strategiesByGroupCache to fill the panel, and
 * Add passes name, strategy and dates to the callback on a background task before closing.
 */
using OptionAnalyticsPanel.Business;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OptionAnalyticsPanel.AdditionalScreens.Strategies
{
    public class OptionAnalyticsStrategyScreen : Plugin
    {
        /// <summary>
        /// Used as both the value and the initial title of the two special combo items; Localize
        /// later swaps in a translated title.
        /// </summary>
        private static string ALL_VISIBLE_COMBO_ITEM = loc.key("All visible");
        private static string NO_SELECTED_COMBO_ITEM = loc.key("No selected");

        private const string STRATEGY_DEFINITION_PANEL = "strategy_definition_panel";
        private const string STRATEGIES_GROUP_CONTAINER = "groups_container";
        private const string FOOTER_BUTTONS_CLASS = "withButtons";
        private const string STRATEGY_IMAGE_ID = "strategy_image";
        private const string STRATEGY_NAME_ID = "strategy_name";
        private const string STRATEGY_FILTER_ID = "strategy_filter";
        private const string ALLOWED_OPTIONS_ID = "allowed_options";
        private const string STRATEGY_STRUCTURE_ID = "strategy_structure";
        private const string STRATEGY_DESCRIPTION_ID = "strategy_description";
        private const string STRATEGY_DESCRIPTION_LABEL_ID = "strategy_description:label";
        private const string ADD_STRATEGY_BUTTON_ID = "add_strategy";
        private const string CANCEL_BUTTON_ID = "cancel_strategy";
        private const string UNKNOWN_STRATEGY_NAME = "Unknown";

        private OptionAnalyticsStrategyManager strategyManager;
        /// <summary>
        /// Maps each strategy leaf node to its strategy. Keys are VisualStrategyGroup instances
        /// compared by reference, and entries are only ever added, so each filter rebuild adds a
        /// new set of nodes alongside the old ones.
        /// </summary>
        private Dictionary<ISettingsGroup, OptionAnalyticsStrategyBase> strategiesByGroupCache;
        /// <summary>
        /// Top-level group controllers currently in the tree; each has GroupController_MouseUp
        /// attached and is disposed by ClearNavigationGroups.
        /// </summary>
        private List<GroupViewController> navGroupControllers;


        private TextBoxViewController strategyNameController;
        private TextBoxViewController strategyNameFilterController;
        private TextBoxViewController strategyStructureController;
        private LabelViewController strategyDescriptionController;
        private DropDownViewController allowedOptionsController;
        private ButtonViewController addStrategyController;
        private ButtonViewController cancelController;

        private bool footerButtonsVisibility;
        private GroupViewController selectedNode;
        private OptionAnalyticsStrategyBase selectedStrategy;
        /// <summary>
        /// Set from the CALLBACK parameter in Populate; receives the entered name, the selected
        /// strategy and the chosen expiration dates.
        /// </summary>
        private Action<string, OptionAnalyticsStrategyBase, IEnumerable<DateTime>> addStrategyCallback;
        /// <summary>
        /// Expiration dates the strategy may be applied to, taken from the PARAMETER argument;
        /// Populate replaces a missing value with an empty list.
        /// </summary>
        private IEnumerable<DateTime> allowedOptionNames;
        /// <summary>
        /// Dates passed to the callback; starts as an empty list and changes only when the
        /// drop-down reports a new value.
        /// </summary>
        private IEnumerable<DateTime> selectedOptions;

        private ComboItem allVisibleComboItem;
        private ComboItem noSelectedComboItem;
        /// <summary>
        /// Source for the pending debounced search; replaced by RequestSearch and cancelled in
        /// Dispose.
        /// </summary>
        private CancellationTokenSource CancelationSource = null;
        /// <summary>
        /// Connection id of the symbol last passed to Populate; stays unchanged when a call carries
        /// no symbol.
        /// </summary>
        private string connectionDependencyId;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = nameof(OptionAnalyticsStrategyScreen),
                TemplateName = "StrategiesSelector.html",
                Title = loc._("Strategies"),
                FolderName = "OptionAnalyticsPanel",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterOnOwner,
                    HeaderVisible = true
                }
            };
        }

        /// <summary>
        /// Setting a different node moves the Selected flag from the old node to the new one. It
        /// then fills the detail panel with the node's cached strategy, or hides the panel when the
        /// node is null or not in the cache. Setting the current value again does nothing, which is
        /// why Populate clears it to null before reselecting.
        /// </summary>
        private GroupViewController SelectedGroup
        {
            get => selectedNode;
            set
            {
                if (this.selectedNode == value)
                {
                    return;
                }

                if (this.selectedNode != null)
                {
                    this.selectedNode.Selected = false;
                }

                this.selectedNode = value;

                if (this.selectedNode != null)
                {
                    this.selectedNode.Selected = true;
                }

                if (this.selectedNode != null && this.strategiesByGroupCache.TryGetValue(this.selectedNode.SettingsGroup, out OptionAnalyticsStrategyBase strategy))
                {
                    this.PopulateStrategyInfoScreenHTML(strategy, allowedOptionNames);
                    this.selectedStrategy = strategy;
                }
                else
                {
                    this.HideStrategyInfoScreenHTML();
                    this.selectedStrategy = null;
                }
            }
        }

        /// <summary>
        /// Stores the flag and adds or removes the withButtons CSS class on the definition panel to
        /// match.
        /// </summary>
        private bool FooterButtonsVisibility
        {
            get => this.footerButtonsVisibility;
            set
            {
                this.footerButtonsVisibility = value;
                this.Window.Browser.UpdateHtml(STRATEGY_DEFINITION_PANEL, this.footerButtonsVisibility ? HtmlAction.AddClassName : HtmlAction.RemoveClassName, FOOTER_BUTTONS_CLASS);
            }
        }

        public override Size DefaultSize => new Size(575, 490);
        public bool IsConnected { get; private set; }

        public override void Initialize()
        {
            base.Initialize();

            this.strategyManager = new OptionAnalyticsStrategyManager();
            this.strategiesByGroupCache = new Dictionary<ISettingsGroup, OptionAnalyticsStrategyBase>();
            this.navGroupControllers = new List<GroupViewController>();
            this.selectedOptions = new List<DateTime>();
            this.allVisibleComboItem = new ComboItem(ALL_VISIBLE_COMBO_ITEM, ALL_VISIBLE_COMBO_ITEM);
            this.noSelectedComboItem = new ComboItem(NO_SELECTED_COMBO_ITEM, NO_SELECTED_COMBO_ITEM);

            // The tree container and detail panel are cleared first, so the window starts with an
            // empty tree and a hidden panel before any controllers are attached.
            this.ClearNavigationGroups();
            this.HideStrategyInfoScreenHTML();

            this.strategyNameFilterController = new TextBoxViewController(this.Window.Browser, STRATEGY_FILTER_ID, true);
            this.strategyNameFilterController.Initialize();
            this.strategyNameFilterController.Populate();
            this.strategyNameFilterController.ValueChanged += StrategyNameFilterController_ValueChanged;

            // Builds the full tree with no filter. This fills strategiesByGroupCache, which
            // Populate relies on to pick an initial selection.
            this.PopulateStrateriesTree(string.Empty);            

            this.strategyNameController = new TextBoxViewController(this.Window.Browser, STRATEGY_NAME_ID, true);
            this.strategyNameController.Initialize();
            this.strategyNameController.Populate();
            this.strategyNameController.Enabled = true;

            this.strategyStructureController = new TextBoxViewController(this.Window.Browser, STRATEGY_STRUCTURE_ID, true);
            this.strategyStructureController.Initialize();
            this.strategyStructureController.Populate();
            // The structure box is read-only, while the name box stays editable so the user can
            // rename the strategy before adding it.
            this.strategyStructureController.Enabled = false;

            this.strategyDescriptionController = new LabelViewController(this.Window.Browser, STRATEGY_DESCRIPTION_ID);
            this.strategyDescriptionController.Initialize();
            this.strategyDescriptionController.Populate();

            this.allowedOptionsController = new DropDownViewController(this.Window.Browser, ALLOWED_OPTIONS_ID);
            this.allowedOptionsController.Initialize();
            this.allowedOptionsController.ValueChanged += AllowedOptionsController_ValueChanged;

            this.addStrategyController = new ButtonViewController(this.Window.Browser, ADD_STRATEGY_BUTTON_ID);
            this.addStrategyController.Initialize();
            this.addStrategyController.Populate();
            this.addStrategyController.Click += AddStrategyController_Click;

            this.cancelController = new ButtonViewController(this.Window.Browser, CANCEL_BUTTON_ID);
            this.cancelController.Initialize();
            this.cancelController.Populate();
            this.cancelController.Click += CancelController_Click;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Each Populate call replaces the callback. A call without CALLBACK therefore leaves
            // no callback, and the Add button then only closes the window.
            var strategyAddCallback = args?.GetParam("CALLBACK") as Action<string, OptionAnalyticsStrategyBase, IEnumerable<DateTime>>;
            if (strategyAddCallback != null)
            {
                this.addStrategyCallback = strategyAddCallback;
            }
            else
            {
                this.addStrategyCallback = null;
            }

            var allowedOptions = args?.GetParam("PARAMETER") as IEnumerable<DateTime>;

            if (allowedOptions != null)
            {
                this.allowedOptionNames = allowedOptions;
            }
            else
            {
                this.allowedOptionNames = new List<DateTime>();
            }

            // With a symbol, IsConnected is computed by matching its ConnectionId against the
            // currently connected connections.
            var symbol = args?.GetParam("SYMBOL") as Symbol;
            if (symbol != null)
            {
                this.connectionDependencyId = symbol.ConnectionId;
                this.IsConnected = Core.Instance.Connections.Connected.Any(c => c.Id == this.connectionDependencyId);
            }

            // Clearing the selection first forces the setter to refresh the panel with the new
            // allowed dates, even when the same node is picked again. The node is found by the
            // first cached key's Text, so it resolves to whichever node in the current tree
            // carries that name.
            if (this.strategiesByGroupCache.Count > 0)
            {
                this.SelectedGroup = null;
                this.SelectNodeByName(this.strategiesByGroupCache.First().Key.Text, true);
            }
        }

        public override void Localize()
        {
            base.Localize();

            // Only the titles are translated; the items' values keep the strings set in
            // Initialize.
            if (this.allVisibleComboItem != null)
            {
                this.allVisibleComboItem.Title = loc._(ALL_VISIBLE_COMBO_ITEM);
            }

            if (this.noSelectedComboItem != null)
            {
                this.noSelectedComboItem.Title = loc._(NO_SELECTED_COMBO_ITEM);
            }

            if (this.navGroupControllers.Count > 0)
            {
                foreach (GroupViewController ncontroller in this.navGroupControllers)
                {
                    ncontroller.Localize();
                }
            }
        }

        public override void Dispose()
        {
            // Cancels any pending debounced search so it cannot rebuild the tree after disposal.
            // Event handlers are detached before each controller is disposed, and the tree is
            // cleared before base.Dispose runs.
            this.CancelationSource?.Cancel();

            if (this.strategyNameController != null)
            {
                this.strategyNameController?.Dispose();
            }

            if (this.strategyNameFilterController != null)
            {
                this.strategyNameFilterController.ValueChanged -= StrategyNameFilterController_ValueChanged;
                this.strategyNameFilterController?.Dispose();
            }

            if (this.strategyStructureController != null)
            {
                this.strategyStructureController?.Dispose();
            }

            if (this.strategyDescriptionController != null)
            {
                this.strategyDescriptionController?.Dispose();
            }

            if (this.allowedOptionsController != null)
            {
                this.allowedOptionsController.ValueChanged -= AllowedOptionsController_ValueChanged;
                this.allowedOptionsController?.Dispose();
            }

            if (this.addStrategyController != null)
            {
                this.addStrategyController.Click -= AddStrategyController_Click;
                this.addStrategyController?.Dispose();
            }

            if (this.cancelController != null)
            {
                this.cancelController.Click -= CancelController_Click;
                this.cancelController?.Dispose();
            }

            this.ClearNavigationGroups();
            base.Dispose();
        }

        public override ConnectionDependency GetConnectionStateDependency()
        {
            // Recomputes IsConnected from the stored connection id and shows the footer buttons
            // whenever connected. Unlike PopulateStrategyInfoScreenHTML, it does not also require
            // at least one expiration. It always returns NoDependency.
            this.IsConnected = Core.Instance.Connections.Connected.Any(c => c.Id == this.connectionDependencyId);
            this.FooterButtonsVisibility = this.IsConnected;
            return ConnectionDependency.NoDependency;
        }

        private void GroupController_MouseUp(ViewController viewController, EventArgs e)
        {
            var controller = viewController as GroupViewController;
            if (controller != null)
            {
                // Groups that auto-collapse toggle their collapsed state on each click.
                if (controller.IsNeedAutoCollapse)
                {
                    controller.Collapsed = !controller.Collapsed;
                }

                // Only leaf nodes, those with an empty child list, become the selection. A null
                // group or child list compares as not equal to 0, so such a node is never
                // selected. Strategy nodes are built with empty lists, and top-level groups are
                // built with their strategies.
                if (controller.SettingsGroup?.ChildGroups?.Count == 0)
                {
                    this.SelectedGroup = controller;
                }
            }
        }

        private void AllowedOptionsController_ValueChanged(ViewController viewController)
        {
            // The All visible entry selects every allowed date, and a date entry selects just that
            // date. Any other value, such as the No selected entry, leaves selectedOptions as it
            // was.
            if (allowedOptionsController.SelectedItem.Value is string && ((string)allowedOptionsController.SelectedItem.Value) == "All visible")
            {
                this.selectedOptions = this.allowedOptionNames;
            }
            else if (allowedOptionsController.SelectedItem.Value is DateTime)
            {
                var symbolDate = (DateTime)allowedOptionsController.SelectedItem.Value;
                this.selectedOptions = new List<DateTime> { symbolDate };
            }
        }

        private void CancelController_Click(object sender, EventArgs e)
        {
            this.Window?.Close();
        }

        private void AddStrategyController_Click(object sender, EventArgs e)
        {
            var strategyName = string.IsNullOrEmpty(this.strategyNameController.Text) ? UNKNOWN_STRATEGY_NAME : this.strategyNameController.Text;
            // The callback runs on a thread-pool task, and the window closes without waiting for
            // it. strategyName is captured now, but selectedStrategy and selectedOptions are read
            // from the fields when the task runs.
            Task.Run(() =>
            {
                this.addStrategyCallback?.Invoke(strategyName, this.selectedStrategy, this.selectedOptions);
            });

            this.Window?.Close();
        }

        private void StrategyNameFilterController_ValueChanged(ViewController viewController)
        {
            this.RequestSearch();
        }

        /// <summary>
        /// Builds one group controller for each manager group that has at least one strategy whose
        /// name contains the filter, ignoring case; an empty filter keeps every strategy. Sort
        /// indices step by 10 and are used only by shown items: with the filter call, a group with
        /// no match gets no controller and no index, so the visible groups still read 10, 20, 30.
        /// Each shown strategy becomes a childless VisualStrategyGroup registered in
        /// strategiesByGroupCache.
        /// </summary>
        private void PopulateStrateriesTree(string strategyNameFilter)
        {
            int groupComponentIndexInc = 0;
            foreach (KeyValuePair<string, IList<OptionAnalyticsStrategyBase>> definedStrategiesByGroup in this.strategyManager.DefinedStrategies)
            {
                List<VisualStrategyGroup> groupComponents = new List<VisualStrategyGroup>();

                int strategyComponentIndexInc = 0;
                foreach (OptionAnalyticsStrategyBase strategy in definedStrategiesByGroup.Value)
                {
                    if (string.IsNullOrEmpty(strategyNameFilter) || strategy.Name.Contains(strategyNameFilter, StringComparison.InvariantCultureIgnoreCase))
                    {
                        // The compound assignment yields the incremented value, so the first
                        // strategy in each group gets 10 and the second gets 20.
                        var strategyVisualGroup = new VisualStrategyGroup(strategy.Name, strategyComponentIndexInc += 10, new List<VisualStrategyGroup>());
                        groupComponents.Add(strategyVisualGroup);
                        this.strategiesByGroupCache[strategyVisualGroup] = strategy;
                    }
                }

                if (groupComponents.Count > 0)
                {
                    var groupController = new GroupViewController(this.Window.Browser, STRATEGIES_GROUP_CONTAINER, new VisualStrategyGroup(definedStrategiesByGroup.Key, groupComponentIndexInc += 10, groupComponents));

                    groupController.Initialize();
                    groupController.Populate();

                    groupController.Localize();

                    groupController.MouseUp += this.GroupController_MouseUp;

                    this.navGroupControllers.Add(groupController);
                }
            }
        }

        private void HideStrategyInfoScreenHTML()
        {
            this.Window.Browser.UpdateHtml(STRATEGY_DEFINITION_PANEL, HtmlAction.SetVisibility, "false");
            this.FooterButtonsVisibility = false;
        }

        /// <summary>
        /// Shows the panel and fills it. Footer buttons appear only when connected and at least one
        /// date is allowed. The drop-down gets an All visible entry only for two or more dates,
        /// followed by one entry per date named by GetSerieGroupName, and the first entry is
        /// selected. For three dates, All visible is selected out of four entries and the drop-down
        /// is enabled; for one date, that date is selected and the drop-down is disabled.
        /// </summary>
        private void PopulateStrategyInfoScreenHTML(OptionAnalyticsStrategyBase strategy, IEnumerable<DateTime> allowedOptions)
        {
            this.Window.Browser.UpdateHtml(STRATEGY_DEFINITION_PANEL, HtmlAction.SetVisibility, "true");

            // Count enumerates the sequence, so allowedOptions must be non-null; Populate ensures
            // this once it has run.
            var allowedOptionsCount = allowedOptions.Count();

            
            this.FooterButtonsVisibility = this.IsConnected && allowedOptionsCount > 0;
            
            if (allowedOptionsCount > 0)
            {
                List<ComboItem> allowedOptionComboItems = new List<ComboItem>();

                if (allowedOptionsCount > 1)
                {
                    allowedOptionComboItems.Add(this.allVisibleComboItem);
                }

                allowedOptionComboItems.AddRange(allowedOptions.Select(o => new ComboItem(OptionAnalyticsUtils.GetSerieGroupName(o), o)).ToList());

                this.allowedOptionsController.Items = allowedOptionComboItems;
                this.allowedOptionsController.SelectedItem = allowedOptionComboItems.FirstOrDefault();
            }
            else
            {
                // With no dates, the No selected item is selected, while the Items list from an
                // earlier strategy is left as it was.
                this.allowedOptionsController.SelectedItem = this.noSelectedComboItem;
            }


            this.allowedOptionsController.Enabled = allowedOptionsCount > 1;

            this.strategyNameController.Text = string.IsNullOrEmpty(strategy.Name) ? UNKNOWN_STRATEGY_NAME : strategy.Name;
            this.strategyStructureController.Text = strategy.Structure.Definition;
            this.strategyDescriptionController.Text = strategy.Description;
            
            this.Window.Browser.UpdateHtml(STRATEGY_IMAGE_ID, HtmlAction.SetImageSource, strategy.RelativeImagePath);
        }

        /// <summary>
        /// Searches each top-level group for a descendant node with the given text and selects the
        /// first match. It then sets that group's Collapsed flag to collapse and stops. Empty text
        /// or no match changes nothing.
        /// </summary>
        private void SelectNodeByName(string text, bool collapse)
        {
            if (string.IsNullOrEmpty(text))
            {
                return;
            }

            foreach (GroupViewController ncontroller in this.navGroupControllers)
            {
                GroupViewController strategyNodeController = ncontroller.GetControllerByText(text);
                if (strategyNodeController != null)
                {
                    this.SelectedGroup = strategyNodeController;
                    ncontroller.Collapsed = collapse;
                    break;
                }
            }
        }

        /// <summary>
        /// Detaches and disposes each group controller, empties the list and blanks the container's
        /// inner HTML, so a rebuild starts from an empty tree. selectedNode and
        /// strategiesByGroupCache are not touched.
        /// </summary>
        private void ClearNavigationGroups()
        {
            if (this.navGroupControllers != null)
            {
                foreach (var controller in this.navGroupControllers)
                {
                    controller.MouseUp -= this.GroupController_MouseUp;
                    controller.Dispose();
                }
                this.navGroupControllers.Clear();
            }

            this.Window.Browser.UpdateHtml(STRATEGIES_GROUP_CONTAINER, HtmlAction.SetInnerHtml, string.Empty);
        }

        /// <summary>
        /// Waits 500 ms and then rebuilds the tree from the filter box's current text; a non-empty
        /// filter sets Collapsed to true on every group. Cancelling during the wait throws
        /// TaskCanceledException, which is swallowed, so a superseded search ends silently.
        /// </summary>
        private async void Search(CancellationToken token)
        {
            try
            {
                await Task.Delay(500, token);

                this.ClearNavigationGroups();

                this.PopulateStrateriesTree(this.strategyNameFilterController.Text);

                if (!string.IsNullOrEmpty(this.strategyNameFilterController.Text))
                {
                    foreach (GroupViewController groupController in this.navGroupControllers)
                    {
                        groupController.Collapsed = true;
                    }
                }
            }
            catch (TaskCanceledException)
            {
            }
        }

        /// <summary>
        /// Debounces the filter: each keystroke cancels the pending search and starts a new one.
        /// Typing cov within 500 ms starts three searches, but only the last one rebuilds the tree.
        /// </summary>
        private void RequestSearch()
        {
            CancelationSource?.Cancel();
            CancelationSource = new CancellationTokenSource();
            this.Search(CancelationSource.Token);
        }
    }

    /// <summary>
    /// Minimal ISettingsGroup used for both top-level groups and strategy leaf nodes. ParentGroup
    /// and both action infos are never set and stay null.
    /// </summary>
    class VisualStrategyGroup : ISettingsGroup
    {
        public string Text { get; }
        public int SortIndex { get; }
        public ISettingsGroup ParentGroup { get; }

        public IList<ISettingsGroup> ChildGroups { get; }

        public GroupActionInfo SecondActionInfo { get; }
        public GroupActionInfo FirstActionInfo { get; }

        public VisualStrategyGroup(string name, int index, IList<VisualStrategyGroup> childs)
        {
            this.Text = name;
            this.SortIndex = index;
            // Copies the children into a new list and turns null into an empty list, so
            // ChildGroups is never null and leaf detection by Count == 0 works.
            this.ChildGroups = childs?.OfType<ISettingsGroup>().ToList() ?? new List<ISettingsGroup>();
        }
    }
}
