using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.AlertItem;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Order;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Position;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Table;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions
{
    /// <summary>
    /// Hosts the list of custom actions attached to an alert rule, with an add button, a collapse
    /// toggle and an empty-content prompt shown when the list has no items.
    /// </summary>
    public partial class CustomActionsContainerTemplateViewController : TemplateViewController
    {
        /// <summary>
        /// Only action types in this list are rebuilt on populate; stored actions of any other type
        /// stay in the settings but get no row.
        /// </summary>
        public static List<CustomActionType> RegisteredActions = [
                        CustomActionType.Message,
                        CustomActionType.Sound,
                        CustomActionType.ColoringCell,
                        CustomActionType.ColoringRow,
                        CustomActionType.PlaceOrder,
                        CustomActionType.PlaceBuyMarkerOrder,
                        CustomActionType.PlaceSellMarkerOrder,
                        CustomActionType.CancelAllOrders,
                        CustomActionType.CancelBuyOrders,
                        CustomActionType.CancelSellOrders,
                        CustomActionType.CancelLimitOrders,
                        CustomActionType.CancelStopOrders,
                        CustomActionType.CloseAllPositions,
                        CustomActionType.ClosePositionBySymbol,
                        CustomActionType.CloseNegativePositions,
                        CustomActionType.ClosePositivePositions,
                        CustomActionType.CloseLongPositions,
                        CustomActionType.CloseShortPositions,
                        CustomActionType.Flatten,
                        CustomActionType.Webhook
        ];

        /// <summary>
        /// Upper bound on rows; adding is refused and the add button disabled once this many rows
        /// exist.
        /// </summary>
        private const int maxActions = 5;

        private const string collapseStateId = "alert_items";
        private const string expandOperationName = "open";
        private const string itemsPostfix = "items";
        private const string addButtonPostfix = "add";
        private const string collapsePostfix = "collapse";
        private const string labelPostfix = "label";
        private const string emptyContentPostfix = "emptyContent";
        private const string AddButton = "AddButton";
        private const string AttributeText = "text";
        public List<ActionWrapper> actions;
        public List<CustomActionTemplateViewController> actionViewControllers;
        private readonly ButtonViewController addButtonViewController;
        private readonly ButtonViewController collapseButtonViewController;
        private readonly LabelViewController labelViewController;
        private readonly List<ColumnBaseInformation> columns;
        private bool isCollapsed;

        /// <summary>
        /// Setting the same value again is a no-op, so the CSS class is only toggled on a real
        /// change.
        /// </summary>
        private bool IsCollapsed
        {
            get => isCollapsed;
            set
            {
                if (isCollapsed == value)
                {
                    return;
                }

                isCollapsed = value;
                BindedObject.UpdateHtml(ElementId, isCollapsed ? HtmlAction.AddClass : HtmlAction.RemoveClass, collapseStateId);
            }
        }

        public event Action<ActionWrapper> OnAddAction;
        public event Action<ActionWrapper> OnRemoveAction;

        public CustomActionsContainerTemplateViewController(IHtmlBindable bindedObject, List<ActionWrapper> actions, List<ColumnBaseInformation> columns, string parentId = default) : base(bindedObject, TemplateFile.CustomActions, parentId)
        {
            this.actions = actions;
            this.columns = columns;

            this.actionViewControllers = new List<CustomActionTemplateViewController>();

            addButtonViewController = new ButtonViewController(BindedObject, ElementId + addButtonPostfix);
            collapseButtonViewController = new ButtonViewController(BindedObject, ElementId + collapsePostfix);
            labelViewController = new LabelViewController(BindedObject, ElementId + labelPostfix);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            addButtonViewController.Initialize();
            addButtonViewController.Click += OnAddCustomAction;
            collapseButtonViewController.Initialize();
            collapseButtonViewController.Click += OnCollapseButtonClicked;
            labelViewController.Initialize();
            Localize();
        }

        /// <summary>
        /// Existing rows are disposed and the items container emptied first; without this a
        /// repopulate would append duplicates of every row.
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();

            foreach (var actionViewController in this.actionViewControllers)
            {
                actionViewController.Dispose();
            }
            this.actionViewControllers.Clear();
            BindedObject.UpdateHtml(ElementId + itemsPostfix, HtmlAction.SetInnerHtml, string.Empty);

            addButtonViewController.Populate();
            collapseButtonViewController.Populate();
            labelViewController.Populate();

            foreach (var action in actions)
            {
                // Assumes every stored action carries a type setting whose value casts to
                // CustomActionType.
                var type = (CustomActionType)action.Settings.GetItemByName(CustomActionSettingsFactory.type).Value;
                if (RegisteredActions.Contains(type))
                {
                    OnAddButtonClicked(type, action.Settings);
                }
            }

            // Shows the empty prompt only when no row was created, including when every stored
            // action had an unregistered type.
            OnAddButtonClicked(!actionViewControllers.Any());
        }

        protected override void UpdateEnability()
        {
            foreach (var actionViewController in this.actionViewControllers)
            {
                actionViewController.Enabled = Enabled;
            }

            this.addButtonViewController.Enabled = Enabled;
            this.collapseButtonViewController.Enabled = Enabled;

            base.UpdateEnability();
        }

        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();

            BindedObject.UpdateHtml(ElementId + itemsPostfix, HtmlAction.SetVisible, Visible.ToString());
            foreach (var actionViewController in this.actionViewControllers)
            {
                actionViewController.Visible = Visible;
            }

            this.addButtonViewController.Visible = Visible;
            this.collapseButtonViewController.Visible = Visible;
            this.labelViewController.Visible = Visible;
        }

        public override void Localize()
        {
            base.Localize();

            addButtonViewController.Tooltip = loc._("Add");
            addButtonViewController.Text = loc._("Custom actions");
            labelViewController.Text = loc._("Actions number");
            collapseButtonViewController.Tooltip = loc._("Actions list");

            LocalizeEmptyContent();
        }

        /// <summary>
        /// Child rows are unhooked from ValueChanged before disposal so a late change cannot reach
        /// a disposed container.
        /// </summary>
        public override void Dispose()
        {
            collapseButtonViewController.Click -= OnCollapseButtonClicked;
            collapseButtonViewController.Dispose();
            addButtonViewController.Click -= OnAddCustomAction;
            addButtonViewController.Dispose();

            foreach (var actionViewController in this.actionViewControllers)
            {
                actionViewController.ValueChanged -= OnValueChanged;
                actionViewController.Dispose();
            }
            base.Dispose();
        }

        /// <summary>
        /// Create may return null for a type it cannot build; such a type is skipped silently and
        /// no row is added.
        /// </summary>
        private void OnAddButtonClicked(CustomActionType type, IList<SettingItem> settings)
        {
            var actionViewController = CustomActionTemplateViewController.Create(BindedObject, type, settings, this.columns, ElementId + itemsPostfix);
            if (actionViewController != null)
            {
                actionViewController.Initialize();
                actionViewController.Populate();
                actionViewController.ValueChanged += OnValueChanged;
                actionViewController.ActionTypeChanged += OnActionTypeChanged;
                actionViewController.OnRemove += OnRemoveButtonClicked;

                actionViewControllers.Add(actionViewController);
            }
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            BindedObject.RemoveEventHandler(emptyContentPostfix, MouseEvent.MouseLeftClick, OnEmptyContentClicked);
        }

        private void OnCollapseButtonClicked(object sender, EventArgs e)
        {
            IsCollapsed = !isCollapsed;
        }

        /// <summary>
        /// A row changed its type, so the action list is rebuilt from the current rows and the
        /// whole panel is repopulated to render the new row template.
        /// </summary>
        private void OnActionTypeChanged(CustomActionTemplateViewController customActionTemplateViewController)
        {
            List<ActionWrapper> newActions = new();

            foreach (var actionViewController in this.actionViewControllers)
            {
                newActions.Add(actionViewController.ActionWrapper);
            }

            actions = newActions;
            base.OnValueChanged(null);

            OnPopulate();
        }

        private void OnValueChanged(ViewController sender)
        {
            base.OnValueChanged(null);
        }

        /// <summary>
        /// The actions list is cleared and refilled in place rather than replaced, so any caller
        /// holding the same list sees the removal.
        /// </summary>
        private void OnRemoveButtonClicked(CustomActionTemplateViewController customActionTemplateViewController)
        {
            actionViewControllers.Remove(customActionTemplateViewController);

            this.actions.Clear();
            foreach (var actionViewController in actionViewControllers)
            {
                this.actions.Add(actionViewController.ActionWrapper);
            }

            base.OnValueChanged(null);

            // Removing the last row brings the empty prompt back.
            OnAddButtonClicked(!actionViewControllers.Any());
            UpdateAddButtonAvailability();
            OnRemoveAction?.Invoke(customActionTemplateViewController.ActionWrapper);
        }

        private void OnAddCustomAction(object sender, EventArgs e)
        {
            AddNewAction();
        }

        /// <summary>
        /// Expanding first keeps a newly added row visible even when the panel was collapsed.
        /// </summary>
        private void AddNewAction()
        {
            IsCollapsed = false;

#if AREA_TABLE // new rows are row-colouring actions of the table renderer, which is not in the build yet
            if (actionViewControllers.Count < maxActions)
            {
                // New rows always start as a row-colouring action with a copy of its default
                // settings, so edits do not change the shared defaults.
                var settingItems = FillRowCustomAction.ColoringRowDefaultSettings.ToList();

                OnAddButtonClicked(CustomActionType.ColoringRow, settingItems);

                // Subscribers receive a new wrapper built on the same settings list passed to the
                // row.
                this.OnAddAction?.Invoke(new ActionWrapper(settingItems));

                // With at least one row present, the empty prompt is removed.
                OnAddButtonClicked(false);
                base.OnValueChanged(null);
            }
#endif

            UpdateAddButtonAvailability();
        }

        /// <summary>
        /// Targets the prompt elements by their composed ids; these must match the ids used when
        /// the prompt template is inserted.
        /// </summary>
        private void LocalizeEmptyContent()
        {
            BindedObject.UpdateHtml($"{ElementId}{delimiter}{expandOperationName}{delimiter}{addButtonPostfix}{delimiter}{AddButton}", HtmlAction.SetTooltip, loc._("Add"));
            BindedObject.UpdateHtml($"{ElementId}{delimiter}{expandOperationName}{delimiter}{addButtonPostfix}{delimiter}{AddButton}", HtmlAction.SetInnerHtml, loc._("Add action"));
            BindedObject.UpdateHtml($"{ElementId}{delimiter}{expandOperationName}{delimiter}{addButtonPostfix}{delimiter}{labelPostfix}", HtmlAction.SetInnerHtml, loc._("No actions added"));
        }

        /// <summary>
        /// True inserts the empty prompt template at the end of the items container and wires its
        /// click; false removes that element and its handler.
        /// </summary>
        private void OnAddButtonClicked(bool isAdd)
        {
            if (isAdd)
            {
                BindedObject.InsertTemplate(addButtonPostfix, $"{ElementId}{delimiter}{expandOperationName}{delimiter}{addButtonPostfix}", this.ElementId + itemsPostfix, HtmlInsertPosition.BeforeEnd);
                BindedObject.AddEventHandler($"{ElementId}{delimiter}{expandOperationName}{delimiter}{addButtonPostfix}{delimiter}{AddButton}", MouseEvent.MouseLeftClick, OnEmptyContentClicked, true, AttributeText);
                LocalizeEmptyContent();
            }
            else
            {
                BindedObject.UpdateHtml($"{ElementId}{delimiter}{expandOperationName}{delimiter}{addButtonPostfix}", HtmlAction.RemoveElement, string.Empty);
                BindedObject.RemoveEventHandler($"{ElementId}{delimiter}{expandOperationName}{delimiter}{addButtonPostfix}{delimiter}{AddButton}", MouseEvent.MouseLeftClick, OnEmptyContentClicked);
            }
        }

        private void OnEmptyContentClicked(string elementId, object param)
        {
            AddNewAction();
        }

        /// <summary>
        /// Reflects the cap only; enability from UpdateEnability can be overridden here after an
        /// add or remove.
        /// </summary>
        private void UpdateAddButtonAvailability()
        {
            addButtonViewController.Enabled = actionViewControllers.Count < maxActions;
        }
    }
}
