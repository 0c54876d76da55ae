/*
 * Renders and edits a ConditionData as a list of condition groups. ConditionSetViewController
 * creates one ConditionGroupViewController per ConditionSet in ConditionData.ConditionGroups,
 * placed in its "_items" container, and keeps that controller list and the data's group list in
 * step as groups are added or removed. Groups are added through the add button or through the
 * placeholder button shown while no group exists, and each new group starts with one item on the
 * first available operand. The first group is marked IF and each later one OR, and at most 20
 * groups are rendered. SettingItemConditionViewController hosts the set view as a setting item and
 * re-raises its value changes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Settings.Condition;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Condition.Models;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Condition
{
    using ConditionItem = TradingPlatform.BusinessLayer.Settings.Condition.ConditionItem; // the table filter's ConditionItem (Plugins) would hide the model's row
    public sealed class ConditionSetViewController : TemplateViewController
    {
        /// <summary>
        /// Child element ids are ElementId, "_" and one of these suffixes, so the children of each
        /// instance get distinct ids in the page.
        /// </summary>
        private const string ToggleCollapseBtnId = "toggle_item_visibility";

        private const string EmptyContentId = "emptyContent_2";
        private const string AddButtonId = "AddButton";
        private const string ItemsId = "items";
        /// <summary>
        /// CSS class kept on the element while expanded; IsCollapsed removes it to collapse and
        /// adds it back to expand.
        /// </summary>
        private const string OpenAttr = "open";
        private const string LabelId = "label";

        public readonly ButtonViewController collapseButton;
        /// <summary>
        /// One controller per rendered group, in display order, with index 0 being the IF group. It
        /// holds fewer entries than ConditionData.ConditionGroups when the data has more than
        /// MaxGroupsCount groups.
        /// </summary>
        public readonly List<ConditionGroupViewController> groupControllers;

        private readonly string _labelText;
        private readonly ButtonViewController _addBtn;
        private readonly LabelViewController _label;

        private readonly List<ConditionOperandBase> _operands;
        private readonly ConditionData _conditionData;

        public event Action OnAdd;
        public event Action OnRemove;

        /// <summary>
        /// Once the controller count reaches this, the overload that renders a set returns without
        /// creating a controller, and _update_add_group_btn disables the add button.
        /// </summary>
        private const int MaxGroupsCount = 20;

        private bool _isCollapsed;

        private bool IsCollapsed
        {
            get => _isCollapsed;
            set
            {
                // Returns early when the state is unchanged, so the class is not rewritten on
                // repeated sets.
                if (_isCollapsed == value) return;
                _isCollapsed = value;
                BindedObject.UpdateHtml(ElementId, _isCollapsed ? HtmlAction.RemoveClass : HtmlAction.AddClass, OpenAttr);
            }
        }

        /// <summary>
        /// Children get ids built from ElementId here but are initialized only in OnInitialize; the
        /// add button's click is hooked now, the collapse button's only at initialization.
        /// </summary>
        public ConditionSetViewController(IHtmlBindable bindedObject, ConditionData conditionData, List<ConditionOperandBase> operands, string labelText, string templateName = "conditions_list_2",
            string parentId = null) :
            base(bindedObject, templateName, parentId)
        {
            _conditionData = conditionData;
            _operands = operands;
            groupControllers = [];

            _addBtn = new ButtonViewController(BindedObject, $"{ElementId}_{AddButtonId}");
            _addBtn.Click += _addBtn_Click;

            collapseButton = new ButtonViewController(BindedObject, $"{ElementId}_{ToggleCollapseBtnId}");
            _label = new LabelViewController(BindedObject, $"{ElementId}_{LabelId}");

            _labelText = labelText;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            foreach (var group in groupControllers)
            {
                group.Initialize();
            }
            _addBtn.Initialize();
            collapseButton.Initialize();
            collapseButton.Click += _collapseBtn_Click;
            Localize();
        }

        public override void Localize()
        {
            base.Localize();
            _addBtn.Text = loc._("[Settings]Add condition");
            _addBtn.Tooltip = string.Format(loc._("[Menu]Up to {0}"), loc._("[Settings]conditions"));
            _label.Text = _labelText;
            collapseButton.Tooltip = loc._("[QS]Collapse/Expand");
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            // Empties the items container and the controller list first, so populating again
            // rebuilds the groups from the data instead of appending to those already shown.
            BindedObject.UpdateHtml($"{ElementId}_{ItemsId}", HtmlAction.SetInnerHtml, string.Empty);
            groupControllers.Clear();
            collapseButton.Populate();

            // Uses the overload that takes an existing set, which renders it without adding it to
            // ConditionGroups again; sets past MaxGroupsCount stay in the data but get no
            // controller.
            foreach (var set in _conditionData.ConditionGroups)
            {
                _addButton_Click(set);
            }

            _addBtn.Populate();

            // Shows the placeholder only when no group was rendered, for example when
            // ConditionGroups is empty.
            _visibilityChanged(!groupControllers.Any());
        }

        protected override void UpdateEnability()
        {
            // Passes the container's Enabled state on to the add button and to every group.
            _addBtn.Enabled = Enabled;
            foreach (var group in groupControllers)
            {
                group.Enabled = Enabled;
            }
            base.UpdateEnability();
        }

        protected override void UnsubscribeEvents()
        {
            BindedObject.RemoveEventHandler(ToggleCollapseBtnId, JsEvents.Click, _groups_controller_VisibilityChanged);
            base.UnsubscribeEvents();
        }

        private void _collapseBtn_Click(object sender, EventArgs e)
        {
            IsCollapsed = !IsCollapsed;
        }

        private void _addButton_Click(ConditionSet set)
        {
            if (groupControllers.Count >= MaxGroupsCount) return;

            var controller = new ConditionGroupViewController(BindedObject, set, _operands, $"{ElementId}_{ItemsId}");

            controller.RemoveRequested += _groupController_RemoveRequested;
            controller.ValueChanged += _controller_ValueChanged;

            controller.Initialize();
            controller.Populate();
            // The type depends on whether groups are already shown: the first rendered group gets
            // IF, and with two groups shown a third gets OR.
            controller.ConditionControllerType = groupControllers.Any() ? ConditionControllerType.OR : ConditionControllerType.IF;

            // Added only after the type is chosen, because the Any() check must see just the
            // groups before this one.
            groupControllers.Add(controller);

            OnAdd?.Invoke();
        }

        private void _controller_ValueChanged(ViewController sender)
        {
            // An edit in any group is raised again as this controller's own value change, with no
            // sender.
            OnValueChanged(null);
        }

        private void _addBtn_Click(object sender, EventArgs e)
        {
            _addButton_Click();
        }

        private void _groupController_RemoveRequested(ConditionGroupViewController controller)
        {
            // Drops both the controller and its ConditionGroup from the data, brings the
            // placeholder back if none remain, then relabels the rest.
            groupControllers.Remove(controller);

            _conditionData.ConditionGroups.Remove(controller.ConditionGroup);

            _visibilityChanged(!groupControllers.Any());

            // Example: removing the first of three groups leaves two OR groups, which this turns
            // into IF, OR.
            _first_condition_fix();

            // Re-enables the add button once the count is back below the cap.
            _update_add_group_btn();

            OnRemove?.Invoke();
        }

        private void _groups_controller_VisibilityChanged(string id, object value)
        {
            // Clicking the placeholder's button adds a new group.
            _addButton_Click();
        }

        private void _visibilityChanged(bool isVisible)
        {
            // The placeholder's ids are derived from ElementId, so both branches below address the
            // same inserted element and its button.
            var emptyId = $"{ElementId}_{EmptyContentId}_mini_btn_sel_4";
            var emptyBtnId = $"{emptyId}_btn";

            if (isVisible)
            {
                // Appends the placeholder template at the end of the items container and hooks its
                // button to add a group.
                BindedObject.InsertTemplate("mini_btn_sel_4", emptyId, $"{ElementId}_{ItemsId}", HtmlInsertPosition.BeforeEnd);

                BindedObject.AddEventHandler(emptyBtnId, JsEvents.Click, _groups_controller_VisibilityChanged, true);
                BindedObject.UpdateHtml(emptyBtnId, HtmlAction.SetTooltip, loc._("[Settings]remove"));
                BindedObject.UpdateHtml(emptyBtnId, HtmlAction.SetInnerHtml, loc._("[Settings]remove"));
                BindedObject.UpdateHtml($"{emptyId}_text", HtmlAction.SetInnerHtml, loc._("[Settings]No conditions") + ":");
            }
            else
            {
                // Removes the placeholder element and its click handler; this branch also runs
                // after every add.
                BindedObject.UpdateHtml(emptyId, HtmlAction.RemoveElement, string.Empty);
                BindedObject.RemoveEventHandler(emptyBtnId, JsEvents.Click, _groups_controller_VisibilityChanged);
            }
        }

        private void _addButton_Click()
        {
            // Expands the set so the new group is visible.
            IsCollapsed = false;
            var g = new ConditionSet();
            // Seeds the new group with one item on the first operand; First() throws
            // InvalidOperationException when the operand list is empty.
            g.ConditionItems.Add(new ConditionItem()
            {
                Operand1 = _operands.First()
            });

            // Renders the group before adding it to ConditionGroups, which keeps the controller
            // order and the data order the same.
            _addButton_Click(g);
            _conditionData.ConditionGroups.Add(g);

            OnValueChanged(null);

            _visibilityChanged(false);
            _first_condition_fix();
            _update_add_group_btn();
        }

        private void _first_condition_fix()
        {
            if (!groupControllers.Any()) return;
            // Sets every group to OR and then the first one back to IF, so after any removal only
            // the first group is IF.
            groupControllers.ForEach(c => c.ConditionControllerType = ConditionControllerType.OR);
            groupControllers.First().ConditionControllerType = ConditionControllerType.IF;
        }

        private void _update_add_group_btn()
        {
            // For example, with 20 groups the button is disabled, and after one removal the count
            // of 19 enables it again.
            _addBtn.Enabled = groupControllers.Count < MaxGroupsCount;
        }
    }

    /// <summary>
    /// Hosts a ConditionSetViewController for a setting whose Value is a ConditionData, and raises
    /// that view's value changes as changes of this setting.
    /// </summary>
    public sealed class SettingItemConditionViewController : SettingItemViewController
    {
        private readonly ConditionSetViewController _conditionView;
        public SettingItemConditionViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null) : base(bindedObject, settingItem, "boolean", parentId)
        {
            var value = settingItem.Value as ConditionData;

            // A setting that is not a SettingItemCondition gets an empty operand list.
            var operands = (settingItem as SettingItemCondition)?.AvailableOperands ?? new List<ConditionOperandBase>();

            // The set view is rendered into the "console_scrollable" parent instead of inside this
            // item's own template.
            _conditionView = new ConditionSetViewController(BindedObject, value, operands, settingItem.Text, "conditions_list_2", "console_scrollable");
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            _conditionView.Initialize();
            _conditionView.ValueChanged += _controller_ValueChanged;
            _conditionView.OnAdd += _conditionView_OnAdd;
            _conditionView.OnRemove += _conditionView_OnRemove;
            // Hiding the collapse button leaves the set expanded, since nothing else here toggles
            // it.
            _conditionView.collapseButton.Visible = false;
        }

        public override void Localize()
        {
            base.Localize();
            _conditionView.Localize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            _conditionView.Populate();
        }

        public override void Dispose()
        {
            // Unsubscribes from the inner view before disposing it and then disposes the base.
            _conditionView.OnAdd -= _conditionView_OnAdd;
            _conditionView.OnRemove -= _conditionView_OnRemove;
            _conditionView.ValueChanged -= _controller_ValueChanged;
            _conditionView.Dispose();
            base.Dispose();
        }

        private void _conditionView_OnRemove()
        {
        }

        private void _conditionView_OnAdd()
        {
        }

        private void _controller_ValueChanged(ViewController sender)
        {
            OnValueChanged(null);
        }
    }
}
