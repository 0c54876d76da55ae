/*
 * Keeps a list of saved orders in a table, lets the user create, edit, group and select them, and
 * sends the selected ones to the platform as regular orders or as one OCO group. The inherited
 * order-entry form becomes an editor: PlaceOrder saves the form's parameters into the
 * SavedOrdersManager instead of sending them, and ModifyingOrder decides whether that adds a new
 * entry or replaces one. Table commands arrive as TableCommandParameters and are unpacked by
 * pattern matching, then routed to the manager, after which the table is refreshed.
 * SetSavedOrdersManager must be called before settings are restored, before any command runs and
 * before Dispose, since they all read the manager.
 */
using OrderEntryPanel.Business;
using OrderEntryPanel.Models.SavedOrders;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.Licence;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrderEntryPanel.ViewModels;

public class MultipleOrderEntryViewModel : RegularOrderEntryViewModel
{
    /// <summary>
    /// Whether the order-entry form is shown; persisted in settings under "showOe".
    /// </summary>
    private bool showOe;
    /// <summary>
    /// The saved order being edited in the form, or null when the form creates new saved orders;
    /// PlaceOrder and SubmitOrderRequests both read and clear it.
    /// </summary>
    private SavedOrder modifyingOrder;
    /// <summary>
    /// Orders the submit commands send. The table's selection toggles and the manager's add and
    /// remove events keep it in step, and settings persist it as a comma-separated list of UniqueId
    /// values.
    /// </summary>
    private ObservableCollection<SavedOrder> selectedOrders;

    /// <summary>
    /// One shared "+"/"-" menu used by the quantity, price and trigger-price commands on group
    /// rows; the two items' Action is reassigned each time it is shown, so a click applies to the
    /// group row last used.
    /// </summary>
    private readonly NativeContextMenu changeActionContextMenu;
    private readonly NativeMenuItem increaseActionContextMenu;
    private readonly NativeMenuItem decreaseActionContextMenu;

    [Bindable("showOe")]
    internal bool ShowOe
    {
        get => this.showOe;
        set => SetValue(ref this.showOe, value);
    }

    [Bindable("modifyingOrder")]
    internal SavedOrder ModifyingOrder
    {
        get => this.modifyingOrder;
        set
        {
            // Nothing happens when the same order is assigned again, so re-selecting the order
            // already being edited does not reload the form.
            if (!SetValue(ref this.modifyingOrder, value))
                return;
            // Clearing the order leaves the form as it is and does not hide it; only a non-null
            // order loads its parameters and shows the form.
            if (this.ModifyingOrder is null)
                return;
            this.Populate(new OrderEntryModel { OrderParameters = this.ModifyingOrder });
            this.ShowOe = true;
        }
    }

    [Bindable("selectedSavedOrder")]
    internal ObservableCollection<SavedOrder> SelectedOrders
    {
        get => this.selectedOrders;
        set => this.SetValue(ref this.selectedOrders, value);
    }

    internal Action<NativeContextMenu> ShowContextMenu { get; set; }

    internal string PanelId { get; set; }

    [Bindable("toggleOeCommand")]
    private ICommand ToggleOeCommand { get; }

    [Bindable("submitCommand")]
    private ICommand SubmitCommand { get; }

    [Bindable("submitAsOcoCommand")]
    private ICommand SubmitAsOcoCommand { get; }

    [Bindable("modifyOrderCommand")]
    private ICommand ModifyOrderCommand { get; }

    [Bindable("removeOrderCommand")]
    private ICommand RemoveOrderCommand { get; }

    [Bindable("createGroupCommand")]
    private ICommand CreateGroupCommand { get; }

    [Bindable("excludeFromGroupCommand")]
    private ICommand ExcludeFromGroupCommand { get; }

    [Bindable("moveToGroupCommand")]
    private ICommand MoveToGroupCommand { get; }

    [Bindable("renameGroupCommand")]
    private ICommand RenameGroupCommand { get; }

    [Bindable("ungroupCommand")]
    private ICommand UngroupCommand { get; }

    [Bindable("removeGroupCommand")]
    private ICommand RemoveGroupCommand { get; }

    [Bindable("changeSideCommand")]
    private ICommand ChangeSideCommand { get; }

    [Bindable("reverseSideCommand")]
    private ICommand ReverseSideCommand { get; }

    [Bindable("changeQuatityCommand")]
    private ICommand ChangeQuantityCommand { get; }

    [Bindable("changePriceCommand")]
    private ICommand ChangePriceCommand { get; }

    [Bindable("changeTriggerPriceCommand")]
    private ICommand ChangeTriggerPriceCommand { get; }

    [Bindable("changeTimeInForceCommand")]
    private ICommand ChangeTimeInForceCommand { get; }

    [Bindable("selectItemCommand")]
    private ICommand SelectItemCommand { get; }

    [Bindable("selectGroupCommand")]
    private ICommand SelectGroupCommand { get; }

    internal SavedOrdersManager SavedOrdersManager { get; private set; }

    public override IList<SettingItem> Settings
    {
        get
        {
            var settings = base.Settings;
            settings.Add(new SettingItemBoolean("showOe", this.ShowOe)
            {
                Text = loc._("Show OE"),
                SortIndex = 1000
            });
            // The selection is stored as UniqueId values joined by commas, hidden from the
            // settings UI; e.g. two selected orders with ids a1 and b2 are saved as "a1,b2".
            settings.Add(new SettingItemString("selectedSavedOrders", string.Join(",", this.SelectedOrders.Select(o => o.UniqueId)))
            {
                VisibilityMode = VisibilityMode.Hidden
            });

            return settings;
        }
        set
        {
            // The base settings are applied first, so inherited form state is restored before this
            // panel's own values.
            base.Settings = value;

            this.ShowOe = value.GetValueOrDefault<bool>(this.ShowOe, "showOe");

            // A missing or empty value keeps the current selection instead of clearing it.
            var selectedSavedOrders = value.GetValue<string>("selectedSavedOrders");
            if (string.IsNullOrEmpty(selectedSavedOrders))
                return;

            var selectedSa = selectedSavedOrders.Split([','], StringSplitOptions.RemoveEmptyEntries);
            if (!selectedSa.Any())
                return;

            // The selection is rebuilt from the manager's current orders, so ids with no matching
            // saved order are dropped and the result follows the manager's order rather than the
            // stored string; this needs SavedOrdersManager to be set already.
            this.SelectedOrders = [.. this.SavedOrdersManager.SavedOrders.Where(o => selectedSa.Contains(o.UniqueId))];
        }
    }

    public MultipleOrderEntryViewModel()
    {
        // Each bindable command forwards its parameter object unchanged to the matching handler
        // below.
        this.ToggleOeCommand = new BindingCommand(this.OnToggleOe);
        this.SubmitCommand = new BindingCommand(this.OnSubmit);
        this.SubmitAsOcoCommand = new BindingCommand(this.OnSubmitAsOco);
        this.ModifyOrderCommand = new BindingCommand(this.OnModifyOrder);
        this.RemoveOrderCommand = new BindingCommand(this.OnRemoveOrder);
        this.CreateGroupCommand = new BindingCommand(this.OnCreateGroup);
        this.ExcludeFromGroupCommand = new BindingCommand(this.OnExcludeFromGroup);
        this.MoveToGroupCommand = new BindingCommand(this.OnMoveToGroup);
        this.RenameGroupCommand = new BindingCommand(this.OnRenameGroup);
        this.UngroupCommand = new BindingCommand(this.OnUngroup);
        this.RemoveGroupCommand = new BindingCommand(this.OnRemoveGroup);
        this.ChangeSideCommand = new BindingCommand(this.OnChangeSide);
        this.ReverseSideCommand = new BindingCommand(this.OnReverseSide);
        this.ChangeQuantityCommand = new BindingCommand(this.OnChangeQuantity);
        this.ChangePriceCommand = new BindingCommand(this.OnChangePrice);
        this.ChangeTriggerPriceCommand = new BindingCommand(this.OnChangeTriggerPrice);
        this.ChangeTimeInForceCommand = new BindingCommand(this.OnChangeTimeInForce);
        this.SelectItemCommand = new BindingCommand(this.OnSelectItem);
        this.SelectGroupCommand = new BindingCommand(this.OnSelectGroup);

        this.changeActionContextMenu = new NativeContextMenu();
        this.changeActionContextMenu.Items.Add(this.increaseActionContextMenu = new NativeMenuItem
        {
            Text = "+",
            ClickType = NativeMenuClickType.Action
        });
        this.changeActionContextMenu.Items.Add(this.decreaseActionContextMenu = new NativeMenuItem
        {
            Text = "-",
            ClickType = NativeMenuClickType.Action
        }); ;

        // Starts empty so the Settings getter and the event handlers can use the collection before
        // any selection exists.
        this.SelectedOrders = [];
    }

    public override void Dispose()
    {
        base.Dispose();

        // Detaches from the manager so it stops adding to or removing from this instance's
        // selection after disposal.
        this.SavedOrdersManager.OrderAdded -= this.OrderManagerOnOrderAdded;
        this.SavedOrdersManager.OrderRemoved -= this.OrderManagerOnOrderRemoved;
    }

    /// <summary>
    /// Called by the inherited form when the user confirms an order. It stores the order rather
    /// than sending it, and returns true in both branches, so it returns false only for invalid new
    /// parameters.
    /// </summary>
    internal override bool PlaceOrder(OrderRequestParameters requestParameters, Action onSuccessCallback = null)
    {
        if (this.ModifyingOrder is null)
        {
            // Only new orders are validated here; the modify branch passes the parameters to the
            // manager without this check.
            if (!requestParameters.IsValid())
                return false;

            this.SavedOrdersManager.AddOrder(requestParameters);
        }
        else
        {
            this.SavedOrdersManager.ModifyOrder(this.ModifyingOrder.UniqueId, requestParameters);
            // Leaving modify mode means the next confirmation creates a new saved order instead of
            // overwriting the same one again.
            this.ModifyingOrder = null;
        }

        return true;
    }

    internal void SetSavedOrdersManager(SavedOrdersManager manager)
    {
        // Handlers are removed from the previous manager first, so swapping managers never leaves
        // this instance receiving events from two of them.
        if (this.SavedOrdersManager is not null)
        {
            this.SavedOrdersManager.OrderAdded -= this.OrderManagerOnOrderAdded;
            this.SavedOrdersManager.OrderRemoved -= this.OrderManagerOnOrderRemoved;
        }

        // The new manager must not be null, because its events are subscribed right away.
        this.SavedOrdersManager = manager;
        this.SavedOrdersManager.OrderAdded += this.OrderManagerOnOrderAdded;
        this.SavedOrdersManager.OrderRemoved += this.OrderManagerOnOrderRemoved;
    }

    private void SubmitOrderRequests(IList<SavedOrder> savedOrders, GroupOrderType groupOrderType)
    {
        // The first licence rule found among the five package names is enough; the later names are
        // queried only while the earlier ones return null.
        var licence = Core.Instance.Licences.GetLicenceRuleItem("PREMIUM_PACKAGE") ??
                      Core.Instance.Licences.GetLicenceRuleItem("CRYPTO_PACKAGE") ??
                      Core.Instance.Licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE") ??
                      Core.Instance.Licences.GetLicenceRuleItem("BASIC_PACKAGE") ??
                      Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE");
        var isAllowedBySymbol = false;
        if (licence is null)
        {
            // Without a package licence, sending is still allowed if at least one order's symbol
            // is permitted for the all-in-one or premium package; the loop stops at the first such
            // order.
            foreach (var savedOrder in savedOrders)
            {
                isAllowedBySymbol = Core.Instance.RulesManager.IsAllowedBySymbol(savedOrder?.Symbol, "ALLINONE_PACKAGE") ||
                                    Core.Instance.RulesManager.IsAllowedBySymbol(savedOrder?.Symbol, "PREMIUM_PACKAGE");
                if (isAllowedBySymbol)
                    break;
            }
        }

        // An empty order list with no licence always ends here, since the loop never sets the
        // flag.
        if (licence is null && !isAllowedBySymbol)
        {
            Core.Instance.Licences.OnLicenceCheckError("Your license doesn't allow using 'Multiple OE' panel.", string.Empty);
            return;
        }

        if (this.ModifyingOrder is not null)
        {
            // Sending ends any edit in progress, so the form no longer points at an order that is
            // about to be placed.
            this.ModifyingOrder = null;
        }

        foreach (var order in savedOrders)
        {
            // Every order in the batch is tagged with this source before it is sent.
            order.SendingSource = "Multiple OE";
        }

        // All orders go out in one PlaceOrders call as one group, so the group type applies to the
        // whole batch.
        Core.Instance.PlaceOrders([.. savedOrders.Cast<PlaceOrderRequestParameters>()], groupOrderType);
    }

    /// <summary>
    /// Cancelling in the form only leaves modify mode; the saved order keeps its stored values.
    /// </summary>
    private protected override void OnCancel(object obj)
    {
        this.ModifyingOrder = null;
    }

    private void OnToggleOe(object obj)
    {
        this.ShowOe = !this.ShowOe;
    }

    private void OnSubmit(object obj)
    {
        this.SubmitOrderRequests(this.SelectedOrders, GroupOrderType.Regular);
    }

    private void OnSubmitAsOco(object obj)
    {
        // Market orders are left out of the OCO group. At least two orders must remain: three
        // selected with one market sends two as OCO, while two selected with one market sends
        // nothing and shows no message.
        var savedOrders = this.selectedOrders.Where(o => o.OrderType.Behavior != OrderTypeBehavior.Market).ToList();
        if (savedOrders.Count > 1)
            this.SubmitOrderRequests(savedOrders, GroupOrderType.OCO);
    }

    private void OnModifyOrder(object obj)
    {
        // Only a command whose argument is a SavedOrder starts editing; the ModifyingOrder setter
        // then loads and shows the form.
        if (obj is not TableCommandParameters { Arg: SavedOrder savedOrder })
            return;

        this.ModifyingOrder = savedOrder;
    }

    private void OnRemoveOrder(object obj)
    {
        void RemoveSavedOrder(SavedOrder savedOrder)
        {
            // Edit mode is dropped when the order being edited is deleted, so a later confirmation
            // does not try to modify an order that no longer exists.
            if (ReferenceEquals(this.ModifyingOrder, savedOrder))
                this.ModifyingOrder = null;

            this.SavedOrdersManager.RemoveOrder(savedOrder.UniqueId);
        }

        if (obj is not TableCommandParameters tableCommandParameters)
            return;

        // The argument is either a collection of orders, from a multi-row action, or a single
        // order; any other argument does nothing.
        switch (tableCommandParameters.Arg)
        {
            case IEnumerable<SavedOrder> savedOrders:
            {
                foreach (var savedOrder in savedOrders)
                    RemoveSavedOrder(savedOrder);
                break;
            }
            
            case SavedOrder savedOrder:
            {
                RemoveSavedOrder(savedOrder);
                break;
            }
        }
    }

    private void OnCreateGroup(object obj)
    {
        if (obj is not TableCommandParameters { Arg: IList<SavedOrder> orders } parameters)
            return;

        // An empty order list never opens the naming dialog.
        if (!orders.Any())
            return;

        // The rename dialog is opened through an application command on a worker thread. The group
        // is created only inside its callback, with the orders captured now, followed by a table
        // refresh; if the dialog produces no callback, no group is made.
        Task.Run(() =>
        {
            var app = Application.Instance;
            app.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "RenamePlugin",
                Marker = this.PanelId,
                Parameters = new PluginParameters("PARAMETER", new Renamable { AllowEmptyName = false, Name = "New group" })
                    .Add("TITLE", loc._("Create group"))
                    .Add("TEXT", loc._("Name"))
                    .Add("CALLBACK", new Action<IRenamable>(n =>
                    {
                        this.SavedOrdersManager.CreateGroup(n.Name, orders);
                        parameters.Table.UpdateAllItems(false);
                    }))
            });
        });
    }

    private void OnExcludeFromGroup(object obj)
    {
        if (obj is not TableCommandParameters { Arg: IEnumerable<SavedOrder> savedOrders } parameters)
            return;

        // The orders are taken out of their group via the manager, then every table item is
        // redrawn so group rows reflect it.
        this.SavedOrdersManager.RemoveFromGroup(savedOrders);
        parameters.Table.UpdateAllItems(false);
    }

    private void OnMoveToGroup(object obj)
    {
        // The argument must be a tuple of the target group and the orders to move; the move uses
        // the group's UniqueId.
        if (obj is not TableCommandParameters { Arg: ValueTuple<SavedOrdersGroup, List<SavedOrder>> (var group, var orders) } parameters)
            return;

        this.SavedOrdersManager.MoveToGroup(orders, group.UniqueId);
        parameters.Table.UpdateAllItems(false);
    }

    private void OnRenameGroup(object obj)
    {
        if (obj is not TableCommandParameters { Arg: string groupId } parameters)
            return;

        // An id with no matching group does nothing, and no dialog is opened.
        var group = this.SavedOrdersManager.Groups.FirstOrDefault(g => g.UniqueId == groupId);
        if (group is null)
            return;

        Task.Run(() =>
        {
            var app = Application.Instance;
            app.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "RenamePlugin",
                Marker = this.PanelId,
                Parameters = new PluginParameters("PARAMETER", new Renamable { AllowEmptyName = false, Name = group.ToString() })
                    .Add("TITLE", loc._("Rename group"))
                    .Add("TEXT", loc._("Name"))
                    .Add("CALLBACK", new Action<IRenamable>(n =>
                    {
                        this.SavedOrdersManager.RenameGroup(groupId, n.Name);
                        parameters.Table.UpdateAllItems(false);
                    }))
            });
        });
    }

    private void OnUngroup(object obj)
    {
        if (obj is not TableCommandParameters { Arg: IEnumerable<string> groupIds } parameters)
            return;

        // Each id is passed to the manager in turn, and the table is refreshed once after all of
        // them.
        foreach (var groupId in groupIds)
            this.SavedOrdersManager.Ungroup(groupId);

        parameters.Table.UpdateAllItems(false);
    }

    private void OnRemoveGroup(object obj)
    {
        if (obj is not TableCommandParameters tableCommandParameters)
            return;

        // A list of group ids removes each of those groups. Any other argument falls through to
        // the group row the command was raised on, and it does nothing if that row is not a group
        // row.
        switch (tableCommandParameters.Arg)
        {
            case IEnumerable<string> groupIds:
                foreach (var groupId in groupIds)
                    this.SavedOrdersManager.RemoveGroup(groupId);

                tableCommandParameters.Table.UpdateAllItems(false);
                return;
        }

        if (tableCommandParameters.Row is not TableGroupRow tableGroupRow)
            return;

        this.SavedOrdersManager.RemoveGroup(tableGroupRow.GroupValue);
        tableCommandParameters.Table.UpdateAllItems(false);
    }

    private void OnChangeSide(object obj)
    {
        // Only an edit on an order row whose argument is a SelectItem changes the side;
        // SelectItem.Value is cast to Side.
        if (obj is not TableCommandParameters { Table: var table, Row.item.DataObject: SavedOrder savedOrder, Arg: SelectItem selectItem })
            return;

        var side = (Side)selectItem.Value;
        // Picking the side the order already has does not write it back to the manager.
        if (side == savedOrder.Side)
            return;

        savedOrder.Side = side;
        this.SavedOrdersManager.ModifyOrder(savedOrder.UniqueId, savedOrder);
    }

    private void OnReverseSide(object obj)
    {
        if (obj is not TableCommandParameters { Row: TableGroupRow groupRow })
            return;

        // Flips every order in the group row's group, Buy to Sell and any other side to Buy, and
        // saves each one.
        this.GroupedAction(groupRow, savedOrder => savedOrder.Side = savedOrder.Side == Side.Buy ? Side.Sell : Side.Buy);
    }

    private void OnChangeQuantity(object obj)
    {
        if (obj is not TableCommandParameters { Row: var row })
            return;

        // A group row opens the shared +/- menu for the group's orders, while any other non-null
        // row takes the edited value for that single order.
        switch (row)
        {
            case TableGroupRow groupRow:
            {
                this.increaseActionContextMenu.Action = _ => this.GroupedAction(groupRow, savedOrder => savedOrder.IncreaseQuantity());
                this.decreaseActionContextMenu.Action = _ => this.GroupedAction(groupRow, savedOrder => savedOrder.DecreaseQuantity());

                // The menu is placed 70 units above the mouse position.
                this.changeActionContextMenu.Position = new Point(Window.Mouse.Position.X, Window.Mouse.Position.Y - 70);
                this.ShowContextMenu(this.changeActionContextMenu);
                break;
            }

            case not null:
            {
                if (obj is not TableCommandParameters { Table: var table, Row.item.DataObject: SavedOrder savedOrder, Arg: double valueD })
                    return;

                // The signed value sets both side and size: -5 becomes Sell with quantity 5, 3
                // becomes Buy with quantity 3, and 0 becomes Sell with quantity 0.
                savedOrder.Side = valueD > 0
                    ? Side.Buy
                    : Side.Sell;
                savedOrder.Quantity = Math.Abs(valueD);

                this.SavedOrdersManager.ModifyOrder(savedOrder.UniqueId, savedOrder);
                break;
            }
        }
    }

    private void OnChangePrice(object obj)
    {
        if (obj is not TableCommandParameters { Row: var row })
            return;

        switch (row)
        {
            case TableGroupRow groupRow:
            {
                // The same shared menu items are rebound to price steps, replacing any quantity
                // actions set before.
                this.increaseActionContextMenu.Action = _ => this.GroupedAction(groupRow, savedOrder => savedOrder.IncreasePrice());
                this.decreaseActionContextMenu.Action = _ => this.GroupedAction(groupRow, savedOrder => savedOrder.DecreasePrice());

                this.changeActionContextMenu.Position = new Point(Window.Mouse.Position.X, Window.Mouse.Position.Y - 70);
                this.ShowContextMenu(this.changeActionContextMenu);
                break;
            }

            case not null:
            {
                if (obj is not TableCommandParameters { Table: var table, Row.item.DataObject: SavedOrder savedOrder, Arg: double valueD })
                    return;

                // The edited value is stored as-is, with no side change or sign handling, unlike
                // the quantity edit.
                savedOrder.Price = valueD;

                this.SavedOrdersManager.ModifyOrder(savedOrder.UniqueId, savedOrder);
                break;
            }
        }
    }

    private void OnChangeTriggerPrice(object obj)
    {
        if (obj is not TableCommandParameters { Row: var row })
            return;

        switch (row)
        {
            case TableGroupRow groupRow:
            {
                // The shared menu items are rebound to trigger-price steps for the group's orders.
                this.increaseActionContextMenu.Action = _ => this.GroupedAction(groupRow, savedOrder => savedOrder.IncreaseTriggerPrice());
                this.decreaseActionContextMenu.Action = _ => this.GroupedAction(groupRow, savedOrder => savedOrder.DecreaseTriggerPrice());
                this.changeActionContextMenu.Position = new Point(Window.Mouse.Position.X, Window.Mouse.Position.Y - 70);
                this.ShowContextMenu(this.changeActionContextMenu);
                break;
            }

            case not null:
            {
                if (obj is not TableCommandParameters { Table: var table, Row.item.DataObject: SavedOrder savedOrder, Arg: double valueD })
                    return;

                savedOrder.TriggerPrice = valueD;

                this.SavedOrdersManager.ModifyOrder(savedOrder.UniqueId, savedOrder);
                break;
            }
        }
    }

    private void OnChangeTimeInForce(object obj)
    {
        if (obj is not TableCommandParameters { Table: var table, Row.item.DataObject: SavedOrder savedOrder, Arg: SelectItem selectItem })
            return;

        // SelectItem.Value is cast to TimeInForce, and an unchanged value is not written back to
        // the manager.
        var timeInForce = (TimeInForce)selectItem.Value;
        if (savedOrder.TimeInForce == timeInForce)
            return;

        savedOrder.TimeInForce = timeInForce;

        this.SavedOrdersManager.ModifyOrder(savedOrder.UniqueId, savedOrder);
    }

    private void OnSelectItem(object obj)
    {
        if (obj is not TableCommandParameters { Row.item: SavedOrderTableItem item } parameters)
            return;

        // A click flips the row's selection, redraws that item, updates SelectedOrders to match,
        // and then refreshes the displayed rows.
        item.IsSelected = !item.IsSelected;
        item.OnUpdate();
        this.UpdateSelectedOrders(item);
        parameters.Table.UpdateDisplayedRows();
    }

    private void OnSelectGroup(object obj)
    {
        if (obj is not TableCommandParameters { Row: TableGroupRow groupRow } parameters)
            return;

        // Only table items of the clicked group that carry a saved order are considered.
        var savedOrderTableItems = parameters.Table.GetTableItems<SavedOrderTableItem>(i => i.SavedOrder is not null && i.SavedOrder.SavedGroupId == groupRow.GroupValue);
        // If any item in the group is unselected, the whole group gets selected; only a fully
        // selected group gets deselected. E.g. two of three selected selects all three, while
        // three of three clears all.
        bool oldValue = savedOrderTableItems.Any(i => !i.IsSelected);

        foreach (var item in savedOrderTableItems)
        {
            item.IsSelected = oldValue;
            item.OnUpdate();
            this.UpdateSelectedOrders(item);
        }

        parameters.Table.UpdateAllItems(true);
    }

    /// <summary>
    /// New saved orders join the selection automatically, so they are sent by the next submit
    /// unless deselected.
    /// </summary>
    private void OrderManagerOnOrderAdded(object sender, SavedOrder e)
    {
        this.SelectedOrders.Add(e);
    }

    /// <summary>
    /// Deleted orders leave the selection, so a later submit cannot send them.
    /// </summary>
    private void OrderManagerOnOrderRemoved(object sender, SavedOrder e)
    {
        this.SelectedOrders.Remove(e);
    }

    private void GroupedAction(TableGroupRow groupRow, Action<SavedOrder> savedOrderAction)
    {
        // An empty group value or a null action returns without touching any order.
        if (string.IsNullOrEmpty(groupRow.GroupValue) || savedOrderAction is null)
            return;

        // Each order whose SavedGroupId equals the row's group value is changed and saved back
        // through ModifyOrder one at a time.
        var orders = this.SavedOrdersManager.SavedOrders.Where(so => so.SavedGroupId == groupRow.GroupValue);
        foreach (var order in orders)
        {
            savedOrderAction(order);
            this.SavedOrdersManager.ModifyOrder(order.UniqueId, order);
        }
    }
    private void UpdateSelectedOrders(SavedOrderTableItem tableItem)
    {
        if (tableItem.IsSelected)
        {
            // Adding is skipped when the order is already in the selection, so repeated selects
            // never add it twice.
            if (!this.SelectedOrders.Contains(tableItem.SavedOrder))
                this.SelectedOrders.Add(tableItem.SavedOrder);
        }
        else
        {
            this.selectedOrders.Remove(tableItem.SavedOrder);
        }
    }
}
