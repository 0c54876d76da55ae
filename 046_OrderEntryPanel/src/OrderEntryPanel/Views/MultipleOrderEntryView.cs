/*
 * Shows the saved orders of a SavedOrdersManager as a grouped table with inline editors and
 * context menus, on top of the regular order entry form. Initialize builds the buttons, table,
 * menus and group-row editors, and BindContext then binds each of them to a named command or
 * property of the binding context. The table is rebuilt in full by PopulateTable and kept current
 * one order at a time by the manager's add, modify and remove events, which go through AddRow and
 * RemoveRow. Each time the context menu opens, its enabled state, texts and command parameters are
 * recomputed from the current selection.
 */
namespace OrderEntryPanel.Views
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;
    using TradingPlatform.BusinessLayer.DataBinding.Converters;
    using TradingPlatform.BusinessLayer.DataBinding.Extensions;
    using OrderEntryPanel.Business;
    using OrderEntryPanel.Converters;
    using OrderEntryPanel.Models.SavedOrders;
    using OrderEntryPanel.ViewModels;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    /// <summary>
    /// A version of OrderEntryView with ability to work with multiple saved orders.
    /// </summary>
    public class MultipleOrderEntryView : RegularOrderEntryView
    {
        /// <summary>
        /// Toolbar buttons made in Initialize, bound in BindContext and disposed in Dispose.
        /// </summary>
        private ButtonViewController toggleOeButton;
        private ButtonViewController submitAsOcoButton;
        private ButtonViewController submitButton;

        /// <summary>
        /// Context menu entries and the "Group actions" submenu; their command parameters are set
        /// again from the current selection each time the menu opens.
        /// </summary>
        private NativeMenuItem modifyMenuItem;
        private NativeMenuItem removeMenuItem;
        private NativeMenuItem groupActionsMenuItem;
        private NativeMenuItem createNewGroupMenuItem;
        private NativeMenuItem excludeFromGroupMenuItem;
        private NativeMenuItem moveToGroupMenuItem;
        private NativeMenuItem renameGroupMenuItem;
        private NativeMenuItem ungroupMenuItem;
        private NativeMenuItem removeGroupMenuItem;

        /// <summary>
        /// Editors shown in group header rows. They are kept in fields so that BindContext can bind
        /// commands to the same objects the table holds in GroupRowCellsEditingInfo.
        /// </summary>
        private TableEditingInfo reverseSideEditingInfo;
        private TableEditingInfo changeQuantityEditingInfo;
        private TableEditingInfo changePriceEditingInfo;
        private TableEditingInfo changeTriggerPriceEditingInfo;
        private TableEditingInfo selectEditingInfo;
        private TableEditingInfo removeGroupEditingInfo;

        /// <summary>
        /// Display name for the default group, set in Localize and returned by
        /// OrdersTable_FormatGroup; until Localize runs it is null.
        /// </summary>
        private string localizedDefaultGroup;

        /// <summary>
        /// Write-only pass-through to the table, so it can be used only after Initialize has
        /// created OrdersTable.
        /// </summary>
        internal string NoDataGlyph
        {
            set { this.OrdersTable.NoDataGlyph = value; }
        }

        internal Table OrdersTable { get; private set; }

        /// <summary>
        /// Meant to be set through SetSavedOrdersManager, which also moves the event subscriptions;
        /// setting it directly leaves the handlers attached to the old manager.
        /// </summary>
        internal SavedOrdersManager SavedOrdersManager { get; set; }

        /// <inheritdoc />
        public override void Initialize(INativeWindow window)
        {
            // The base view is set up first, before any of the controls this class adds.
            base.Initialize(window);

            // Each button is tied to the browser element with the given id, then initialized and
            // populated in that order.
            this.toggleOeButton = new ButtonViewController(window.Browser, "toggle_oe");
            this.toggleOeButton.Initialize();
            this.toggleOeButton.Populate();

            this.submitAsOcoButton = new ButtonViewController(window.Browser, "submit_as_oco");
            this.submitAsOcoButton.Initialize();
            this.submitAsOcoButton.Populate();

            this.submitButton = new ButtonViewController(window.Browser, "submit");
            this.submitButton.Initialize();
            this.submitButton.Populate();

            // The table is initialized with an empty SavedOrderTableItem. It is grouped by column
            // 15, whose values OrdersTable_FormatGroup treats as saved group ids, and sorted by
            // column 0.
            this.OrdersTable = new Table(window);
            this.OrdersTable.Initialize(new SavedOrderTableItem());
            this.OrdersTable.GroupIndex = 15;
            this.OrdersTable.DefaultExpandGroupRow = true;
            this.OrdersTable.SortIndex = 0;

            this.modifyMenuItem = new NativeMenuItem();
            this.removeMenuItem = new NativeMenuItem();
            this.groupActionsMenuItem = new NativeMenuItem();
            this.createNewGroupMenuItem = new NativeMenuItem();
            this.excludeFromGroupMenuItem = new NativeMenuItem();
            // Its submenu opens on hover, and its Items list starts empty rather than null because
            // UpdateContextMenuItems clears and refills it each time the menu opens.
            this.moveToGroupMenuItem = new NativeMenuItem
            {
                ClickType = NativeMenuClickType.MouseMove,
                Items = new List<NativeMenuItem>(),
            };
            this.renameGroupMenuItem = new NativeMenuItem();
            this.ungroupMenuItem = new NativeMenuItem();
            this.removeGroupMenuItem = new NativeMenuItem();

            // Submenu order: create, exclude and move first, then after a separator the actions on
            // whole groups (rename, ungroup, remove).
            this.groupActionsMenuItem.Items = new List<NativeMenuItem>
            {
                this.createNewGroupMenuItem,
                this.excludeFromGroupMenuItem,
                this.moveToGroupMenuItem,
                new NativeMenuSeparator(),
                this.renameGroupMenuItem,
                this.ungroupMenuItem,
                this.removeGroupMenuItem,
            };

            // Row context menu: Modify, Remove, a separator, then the Group actions submenu.
            this.OrdersTable.ContextMenuItems.Add(this.modifyMenuItem);
            this.OrdersTable.ContextMenuItems.Add(this.removeMenuItem);
            this.OrdersTable.ContextMenuItems.Add(new NativeMenuSeparator());
            this.OrdersTable.ContextMenuItems.Add(this.groupActionsMenuItem);

            // ContextMenuReady refreshes the menu from the selection. The other handlers adapt
            // cell values for editing, name groups, and supply and allow group-row editors; Delete
            // removes the selected orders.
            this.OrdersTable.ContextMenuReady += this.OrdersTableOnContextMenuReady;
            this.OrdersTable.ProcessCellValueBeforeEdit += OrdersTableOnProcessCellValueBeforeEdit;
            this.OrdersTable.FormatGroup += this.OrdersTable_FormatGroup;
            this.OrdersTable.GetValueForGroupRowEditingInfo += this.OrdersTable_GetValueForGroupRowEditingInfo;
            this.OrdersTable.AllowGroupRowEditingInfo += this.OrdersTable_AllowGroupRowEditingInfo;
            this.OrdersTable.DeletePressed += this.OrdersTableOnDeletePressed;

            // Column 13 holds the per-row modify button created in AddRow, so its content is
            // centered.
            this.OrdersTable.columns[13].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;

            // Group header editors, one per column index. Columns 3, 5, 6 and 7 are buttons whose
            // captions come from OrdersTable_GetValueForGroupRowEditingInfo, and column 12 is a
            // checkbox for the whole group.
            this.OrdersTable.GroupRowCellsEditingInfo[3] = this.reverseSideEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
            };
            this.OrdersTable.GroupRowCellsEditingInfo[5] = this.changeQuantityEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
            };
            this.OrdersTable.GroupRowCellsEditingInfo[6] = this.changePriceEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
            };
            this.OrdersTable.GroupRowCellsEditingInfo[7] = this.changeTriggerPriceEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
            };
            this.OrdersTable.GroupRowCellsEditingInfo[12] = this.selectEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.CheckBox,
            };
            // Image-only button in column 14, using the same glyph as the per-row remove button.
            // It is bound to removeGroupCommand, which the removeGroupMenuItem also uses.
            this.OrdersTable.GroupRowCellsEditingInfo[14] = this.removeGroupEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE907",
            };
        }

        /// <inheritdoc />
        protected override void BindContext()
        {
            base.BindContext();

            // These three bindings make PlaceOrderButton visible only while no saved order is
            // being modified (modifyingOrder is null), and Save and Cancel visible only while one
            // is.
            this.Bind(this.PlaceOrderButton, "visible", "modifyingOrder")
                .WithConvertor(new ValueConverter<SavedOrder>(savedOrder => savedOrder == null))
                .ApplyValue();

            this.Bind(this.SaveButton, "visible", "modifyingOrder")
                .WithConvertor(new ValueConverter<SavedOrder>(savedOrder => savedOrder != null))
                .ApplyValue();

            this.Bind(this.CancelButton, "visible", "modifyingOrder")
                .WithConvertor(new ValueConverter<SavedOrder>(savedOrder => savedOrder != null))
                .ApplyValue();

            // The toggle's checked state follows showOe, and clicking it runs toggleOeCommand.
            this.Bind(this.toggleOeButton, "checked", "showOe")
                .ApplyValue();

            this.Bind(this.toggleOeButton, "command", "toggleOeCommand")
                .ApplyValue();

            // Enabled is bound from both modifyingOrder and selectedSavedOrder, each time through
            // a SubmitOcoEnabilityConverter.
            this.Bind(this.submitAsOcoButton, "enabled", "modifyingOrder")
                .WithConvertor(new SubmitOcoEnabilityConverter())
                .ApplyValue();

            this.Bind(this.submitAsOcoButton, "enabled", "selectedSavedOrder")
                .WithConvertor(new SubmitOcoEnabilityConverter())
                .ApplyValue();

            this.Bind(this.submitAsOcoButton, "command", "submitAsOcoCommand")
                .ApplyValue();

            // Same pattern as the OCO button, using SubmitEnabilityConverter; the caption is
            // produced from selectedSavedOrder.
            this.Bind(this.submitButton, "enabled", "modifyingOrder")
                .WithConvertor(new SubmitEnabilityConverter())
                .ApplyValue();

            this.Bind(this.submitButton, "enabled", "selectedSavedOrder")
                .WithConvertor(new SubmitEnabilityConverter())
                .ApplyValue();

            this.Bind(this.submitButton, "text", "selectedSavedOrder")
                .WithConvertor(new SelectedOrdersToSubmitButtonTextConverter())
                .ApplyValue();

            this.Bind(this.submitButton, "command", "submitCommand")
                .ApplyValue();

            // Static menu items are bound to their commands once here. The Move-to entries are
            // created and bound dynamically in UpdateContextMenuItems.
            this.Bind(this.modifyMenuItem, "command", "modifyOrderCommand").ApplyValue();
            this.Bind(this.removeMenuItem, "command", "removeOrderCommand").ApplyValue();
            this.Bind(this.createNewGroupMenuItem, "command", "createGroupCommand").ApplyValue();
            this.Bind(this.excludeFromGroupMenuItem, "command", "excludeFromGroupCommand").ApplyValue();
            this.Bind(this.renameGroupMenuItem, "command", "renameGroupCommand").ApplyValue();
            this.Bind(this.ungroupMenuItem, "command", "ungroupCommand").ApplyValue();
            this.Bind(this.removeGroupMenuItem, "command", "removeGroupCommand").ApplyValue();

            // Group-row editors are bound to the same command names that AddRow uses for the row
            // editors in columns 5, 6 and 7.
            this.Bind(this.reverseSideEditingInfo, "command", "reverseSideCommand")
                .ApplyValue();
            this.Bind(this.changeQuantityEditingInfo, "command", "changeQuatityCommand")
                .ApplyValue();
            this.Bind(this.changePriceEditingInfo, "command", "changePriceCommand")
                .ApplyValue();
            this.Bind(this.changeTriggerPriceEditingInfo, "command", "changeTriggerPriceCommand")
                .ApplyValue();
            this.Bind(this.selectEditingInfo, "command", "selectGroupCommand")
                .ApplyValue();
            this.Bind(this.removeGroupEditingInfo, "command", "removeGroupCommand")
                .ApplyValue();
        }

        /// <summary>
        /// Populates the <see cref="Table"/> with saved order data.
        /// </summary>
        public void PopulateTable()
        {
            // Removes the current row of each saved order, which also releases its editor
            // bindings, before the table is cleared.
            foreach (var savedOrder in this.SavedOrdersManager.SavedOrders)
            {
                this.RemoveRow(savedOrder);
            }

            // The group state is saved before ClearAll discards the rows, and drawing is suspended
            // until the rebuild is done.
            this.OrdersTable.SaveGroupsState();

            this.OrdersTable.SuspendDrawing = true;
            this.OrdersTable.ClearAll();

            // The ids of orders selected in the view model are collected, so the checkbox state
            // survives the rebuild. For example, with orders A, B and C and A and C selected, rows
            // A and C come back checked and B unchecked. If the binding context is some other
            // type, the set stays empty and every row is added unchecked.
            HashSet<string> selectedUniqueIds = new HashSet<string>();
            if (this.BindingContext is MultipleOrderEntryViewModel multipleOrderEntryViewModel)
            {
                selectedUniqueIds = new HashSet<string>(multipleOrderEntryViewModel.SelectedOrders.Select(o => o.UniqueId));
            }

            foreach (var savedOrder in this.SavedOrdersManager.SavedOrders)
            {
                this.AddRow(savedOrder, selectedUniqueIds.Contains(savedOrder.UniqueId));
            }

            // Grouping and sort order are applied once, after all rows are added, and only then is
            // drawing resumed.
            this.OrdersTable.Regroup();
            this.OrdersTable.Resort();
            this.OrdersTable.SuspendDrawing = false;
        }

        /// <summary>
        /// Detaches the three handlers from the previous manager, if any, before attaching them to
        /// the new one, so each event reaches this view once. The new manager is dereferenced at
        /// once, so it must not be null.
        /// </summary>
        internal void SetSavedOrdersManager(SavedOrdersManager manager)
        {
            if (this.SavedOrdersManager != null)
            {
                this.SavedOrdersManager.OrderAdded -= this.ManagerOnOrderAdded;
                this.SavedOrdersManager.OrderModified -= this.ManagerOnOrderModified;
                this.SavedOrdersManager.OrderRemoved -= this.ManagerOnOrderRemoved;
            }

            this.SavedOrdersManager = manager;

            this.SavedOrdersManager.OrderAdded += this.ManagerOnOrderAdded;
            this.SavedOrdersManager.OrderModified += this.ManagerOnOrderModified;
            this.SavedOrdersManager.OrderRemoved += this.ManagerOnOrderRemoved;
        }

        public override void Localize()
        {
            base.Localize();

            // PlaceOrderButton is relabeled here because in this view it adds the order to the
            // list instead of placing it.
            this.PlaceOrderButton.Text = loc._("Add to basket");
            this.toggleOeButton.Tooltip = loc._("Show/hide order entry");
            this.submitAsOcoButton.Text = loc._("Submit as OCO");
            this.modifyMenuItem.Text = loc._("Modify");
            this.groupActionsMenuItem.Text = loc._("Group actions");
            this.createNewGroupMenuItem.Text = loc._("Create new");
            this.excludeFromGroupMenuItem.Text = loc._("Exclude from group");
            this.moveToGroupMenuItem.Text = loc._("Move to");
            this.renameGroupMenuItem.Text = loc._("Rename");
            this.ungroupMenuItem.Text = loc._("Ungroup");
            // Group name shown for orders in SavedOrderTableItem.DEFAULT_GROUP.
            this.localizedDefaultGroup = loc._("Portfolio");
            this.OrdersTable.NoDataMessage = loc._("No order requests to show");
            this.OrdersTable.NoDataComment = loc._("Add some order requests to watch them");
        }

        public override void Dispose()
        {
            // Unsubscribes from the current manager, which must be set by this point, and then
            // disposes the buttons and the table created in Initialize.
            base.Dispose();

            this.SavedOrdersManager.OrderAdded -= this.ManagerOnOrderAdded;
            this.SavedOrdersManager.OrderModified -= this.ManagerOnOrderModified;
            this.SavedOrdersManager.OrderRemoved -= this.ManagerOnOrderRemoved;

            this.toggleOeButton.Dispose();
            this.submitAsOcoButton.Dispose();
            this.submitButton.Dispose();
            this.OrdersTable.Dispose();
        }

        /// <summary>
        /// Adds one table row for a saved order and gives its editable cells inline editors, each
        /// bound to a command by name. Callers pass isSelected explicitly: PopulateTable uses the
        /// stored selection and ManagerOnOrderAdded uses true.
        /// </summary>
        private void AddRow(SavedOrder request, bool isSelected = true)
        {
            // A symbol or account in Fake state is replaced with the one Core returns for its
            // CreateInfo. The editors below then read MinLot and TickSize from the resolved
            // symbol.
            if (request?.Symbol?.State == BusinessObjectState.Fake)
            {
                request.Symbol = Core.Instance.GetSymbol(request.Symbol.CreateInfo());
            }

            if (request?.Account?.State == BusinessObjectState.Fake)
            {
                request.Account = Core.Instance.GetAccount(request.Account.CreateInfo());
            }

            // The row is created from a new SavedOrderTableItem wrapping the request, and its
            // cells are configured by column index.
            var row = this.OrdersTable.AddItem(new SavedOrderTableItem(request)
            {
                IsSelected = isSelected,
            }) as TableRow;

            // Side editor with Buy and Sell choices; the current choice is the item whose value
            // equals request.Side.
            var sideList = new List<SelectItem>()
            {
                new SelectItem(loc._("Buy"), Side.Buy),
                new SelectItem(loc._("Sell"), Side.Sell),
            };

            row.cells[3].ReadOnly = false;
            row.cells[3].QuickTableEditingInfo = new TableEditingInfo()
            {
                ControlType = ControlType.NumericUpDown,
                Settings = new SettingItemSelectorLocalized(
                    string.Empty,
                    sideList.FirstOrDefault(s => (Side)s.Value == request.Side),
                    sideList),
            };
            this.Bind(row.cells[3].QuickTableEditingInfo, "command", "changeSideCommand").ApplyValue();

            // Quantity editor that steps by the symbol's MinLot, with as many decimals as
            // GetValuePrecision reports for it. With a MinLot of 0.01, each step changes the
            // quantity by 0.01.
            row.cells[5].ReadOnly = false;
            row.cells[5].QuickTableEditingInfo = new TableEditingInfo()
            {
                ControlType = ControlType.NumericUpDown,
                Settings = new SettingItemDouble(string.Empty, 0, 0)
                {
                    Increment = request.Symbol.MinLot,
                    DecimalPlaces = CoreMath.GetValuePrecision((decimal)request.Symbol.MinLot),
                    UseTradingNumeric = true,
                },
            };
            this.Bind(row.cells[5].QuickTableEditingInfo, "command", "changeQuatityCommand").ApplyValue();

            // The price editor is created only when the symbol exists and has a numeric tick size;
            // it steps by TickSize, and its decimals come from TickSize the same way quantity's
            // come from MinLot.
            if (request.Symbol is not null && !double.IsNaN(request.Symbol.TickSize))
            {
                row.cells[6].ReadOnly = false;
                row.cells[6].QuickTableEditingInfo = new TableEditingInfo()
                {
                    ControlType = ControlType.NumericUpDown,
                    Settings = new SettingItemDouble(string.Empty, 0, 0)
                    {
                        Increment = request.Symbol.TickSize,
                        DecimalPlaces = CoreMath.GetValuePrecision((decimal)request.Symbol.TickSize),
                        UseTradingNumeric = true,
                    },
                };
                this.Bind(row.cells[6].QuickTableEditingInfo, "command", "changePriceCommand").ApplyValue();
            }

            // The trigger-price editor follows the same tick-size rule as the price editor, but is
            // bound to changeTriggerPriceCommand.
            if (request.Symbol is not null && !double.IsNaN(request.Symbol.TickSize))
            {
                row.cells[7].ReadOnly = false;
                row.cells[7].QuickTableEditingInfo = new TableEditingInfo()
                {
                    ControlType = ControlType.NumericUpDown,
                    Settings = new SettingItemDouble(string.Empty, 0, 0)
                    {
                        Increment = request.Symbol.TickSize,
                        DecimalPlaces = CoreMath.GetValuePrecision((decimal)request.Symbol.TickSize),
                        UseTradingNumeric = true,
                    },
                };
                this.Bind(row.cells[7].QuickTableEditingInfo, "command", "changeTriggerPriceCommand").ApplyValue();
            }

            // The time-in-force editor appears only when the order type provides allowed values.
            // Its choices are those values as formatted by Format(), and if the order's
            // TimeInForce is not among them, FirstOrDefault leaves no current choice.
            if (request.OrderType?.AllowedTifs is not null)
            {
                var timeInForceList = request.OrderType.AllowedTifs.Select(tif => new SelectItem(tif.Format(), tif)).ToList();

                row.cells[8].ReadOnly = false;
                row.cells[8].QuickTableEditingInfo = new TableEditingInfo()
                {
                    ControlType = ControlType.NumericUpDown,
                    Settings = new SettingItemSelectorLocalized(
                        string.Empty,
                        timeInForceList.FirstOrDefault(s => (TimeInForce)s.Value == request.TimeInForce),
                        timeInForceList),
                };
                this.Bind(row.cells[8].QuickTableEditingInfo, "command", "changeTimeInForceCommand").ApplyValue();
            }

            // Checkbox for selection, a modify button and an image-only remove button in columns
            // 12 to 14.
            row.cells[12].ReadOnly = false;
            row.cells[12].QuickTableEditingInfo = new TableEditingInfo()
            {
                ControlType = ControlType.CheckBox,
            };
            this.Bind(row.cells[12].QuickTableEditingInfo, "command", "selectItemCommand").ApplyValue();

            row.cells[13].ReadOnly = false;
            row.cells[13].QuickTableEditingInfo = new TableEditingInfo()
            {
                ControlType = ControlType.Button,
            };
            this.Bind(row.cells[13].QuickTableEditingInfo, "command", "modifyOrderCommand").ApplyValue();

            row.cells[14].ReadOnly = false;
            row.cells[14].QuickTableEditingInfo = new TableEditingInfo()
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE907",
            };
            this.Bind(row.cells[14].QuickTableEditingInfo, "command", "removeOrderCommand").ApplyValue();

            // Runs last so that the NaN checks on Price and TriggerPrice override the ReadOnly =
            // false set above for columns 6 and 7.
            this.AdditionalRowEditingInfoUpdate(row, request);
        }

        /// <summary>
        /// Removes the row of a saved order, matched by UniqueId; an order with no row is ignored.
        /// If two rows share that UniqueId, SingleOrDefault throws.
        /// </summary>
        private void RemoveRow(SavedOrder savedOrder)
        {
            var row = this.OrdersTable
                .GetRows<SavedOrderTableItem>(i => i.SavedOrder.UniqueId == savedOrder.UniqueId)
                .SingleOrDefault();

            if (row == null)
            {
                return;
            }

            // The bindings of every editor column that AddRow may have bound are released before
            // the row is removed.
            this.Unbind(row.cells[3].QuickTableEditingInfo);
            this.Unbind(row.cells[5].QuickTableEditingInfo);
            this.Unbind(row.cells[6].QuickTableEditingInfo);
            this.Unbind(row.cells[7].QuickTableEditingInfo);
            this.Unbind(row.cells[8].QuickTableEditingInfo);
            this.Unbind(row.cells[12].QuickTableEditingInfo);
            this.Unbind(row.cells[13].QuickTableEditingInfo);
            this.Unbind(row.cells[14].QuickTableEditingInfo);

            // Regroup and refresh after removal, so a group that has lost its last row goes away.
            this.OrdersTable.RemoveItem(row.item.ItemId);
            this.OrdersTable.Regroup();
            this.OrdersTable.UpdateAllItems(true);
        }

        /// <summary>
        /// Recomputes every context-menu entry from the rows selected when the menu opens. For
        /// example, with order o1 in group G1 and o2 in the default group selected: Modify is
        /// disabled because two orders are selected, Remove reads "Remove (2)", Exclude gets only
        /// o1, Move-to lists every group except G1, and Rename, Ungroup and Remove group act on G1.
        /// </summary>
        private void UpdateContextMenuItems()
        {
            var selectedOrders = this.OrdersTable.GetSelectedItems<SavedOrder>();
            // A single selected order is used for Modify; any other count gives null.
            var selectedOrder = selectedOrders.Count == 1
                ? selectedOrders[0]
                : null;
            // Orders in the default group are left out of the group actions. selectedGroupId is
            // set only when all the grouped selected orders share one group.
            var selectedOrdersWithGroupsOnly = selectedOrders.Where(o => o.SavedGroupId != SavedOrderTableItem.DEFAULT_GROUP).ToList();
            var selectedGroupIds = selectedOrdersWithGroupsOnly.Select(r => r.SavedGroupId).Distinct().ToList();
            var selectedGroupId = selectedGroupIds.Count == 1
                ? selectedGroupIds[0]
                : null;

            // Each entry's parameter packs the table and the selection, so the bound command knows
            // what to act on.
            this.modifyMenuItem.Enabled = selectedOrder != null;
            this.modifyMenuItem.CommandParameter = new TableCommandParameters(this.OrdersTable, null, selectedOrder);

            this.removeMenuItem.Enabled = selectedOrders.Count > 0;
            this.removeMenuItem.CommandParameter = new TableCommandParameters(this.OrdersTable, null, selectedOrders);
            this.removeMenuItem.Text = loc._("Remove");
            if (selectedOrders.Count > 1)
            {
                this.removeMenuItem.Text += $" ({selectedOrders.Count})";
            }

            this.createNewGroupMenuItem.Enabled = selectedOrders.Count > 0;
            this.createNewGroupMenuItem.CommandParameter = new TableCommandParameters(this.OrdersTable, null, selectedOrders);

            this.excludeFromGroupMenuItem.Enabled = selectedOrdersWithGroupsOnly.Count > 0;
            this.excludeFromGroupMenuItem.CommandParameter = new TableCommandParameters(this.OrdersTable, null, selectedOrdersWithGroupsOnly);

            // The bindings made for the previous Move-to entries are released before the list is
            // rebuilt.
            foreach (var nativeMenuItem in this.moveToGroupMenuItem.Items)
            {
                this.Unbind(nativeMenuItem);
            }

            this.moveToGroupMenuItem.Items.Clear();
            // One entry per group, except the single group the selection already belongs to. Each
            // entry carries the target group together with all selected orders.
            foreach (var group in this.SavedOrdersManager.Groups)
            {
                if (selectedGroupId != group.UniqueId)
                {
                    var moveMenuItem = new NativeMenuItem
                    {
                        Text = group.ToString(),
                        CommandParameter = new TableCommandParameters(this.OrdersTable, null, (group, selectedOrders)),
                    };
                    this.Bind(moveMenuItem, "command", "moveToGroupCommand").ApplyValue();

                    this.moveToGroupMenuItem.Items.Add(moveMenuItem);
                }
            }

            // Move-to is disabled when no target groups remain, for example when the only group is
            // the one already selected.
            this.moveToGroupMenuItem.Enabled = this.moveToGroupMenuItem.Items.Count > 0;

            // Rename needs exactly one group, while Ungroup and Remove group take the whole list
            // of distinct group ids.
            this.renameGroupMenuItem.Enabled = selectedGroupId != null;
            this.renameGroupMenuItem.CommandParameter = new TableCommandParameters(this.OrdersTable, null, selectedGroupId);

            this.ungroupMenuItem.Enabled = selectedOrdersWithGroupsOnly.Count > 0;
            this.ungroupMenuItem.CommandParameter = new TableCommandParameters(this.OrdersTable, null, selectedGroupIds);

            this.removeGroupMenuItem.Enabled = selectedOrdersWithGroupsOnly.Count > 0;
            this.removeGroupMenuItem.CommandParameter = new TableCommandParameters(this.OrdersTable, null, selectedGroupIds);
            this.removeGroupMenuItem.Text = loc._("Remove");
            if (selectedGroupIds.Count > 1)
            {
                this.removeGroupMenuItem.Text += $" ({selectedOrders.Count})";
            }
        }

        /// <summary>
        /// The menu argument is not used; the menu items are updated in place.
        /// </summary>
        private void OrdersTableOnContextMenuReady(NativeContextMenu menu)
        {
            this.UpdateContextMenuItems();
        }

        /// <summary>
        /// Gives the cell editor its starting value. The side and time-in-force cells return a
        /// SelectItem around the order's raw value, in the form their selector editors use; every
        /// other cell returns its displayed value.
        /// </summary>
        private static object OrdersTableOnProcessCellValueBeforeEdit(TableCell cell, TableRow row)
        {
            // A cell that does not belong to the row falls back to its own value.
            var cellIndex = row.cells.IndexOf(cell);
            if (cellIndex == -1)
            {
                return cell.Value;
            }

            switch (cellIndex)
            {
                // The value is read from the SavedOrder itself rather than from the cell text.
                case 3:
                    var side = (row.item as SavedOrderTableItem).SavedOrder.Side;
                    var sideItem = new SelectItem(string.Empty, side);
                    return sideItem;

                case 8:
                    var timeInForce = (row.item as SavedOrderTableItem).SavedOrder.TimeInForce;
                    var timeInForceItem = new SelectItem(string.Empty, timeInForce);
                    return timeInForceItem;

                default:
                    return cell.Value;
            }
        }

        /// <summary>
        /// Maps a group value to a header caption: the default group gets the localized name, a
        /// known group id gets the group's ToString(), and any other value is shown as is.
        /// </summary>
        private string OrdersTable_FormatGroup(string groupValue)
        {
            if (groupValue == SavedOrderTableItem.DEFAULT_GROUP)
            {
                return this.localizedDefaultGroup;
            }

            var group = this.SavedOrdersManager.Groups.FirstOrDefault(g => g.UniqueId == groupValue);
            if (group != null)
            {
                return group.ToString();
            }

            return groupValue;
        }

        /// <summary>
        /// Supplies the captions for the group-row buttons and the checkbox state for column 12;
        /// any other column gets null.
        /// </summary>
        private object OrdersTable_GetValueForGroupRowEditingInfo(TableGroupRow groupRow, int columnIndex)
        {
            switch (columnIndex)
            {
                case 3:
                    return loc._("reverse").ToUpper();

                case 5:
                case 6:
                case 7:
                    return loc._("+/-");

                // The group checkbox is checked only when every item in the group is selected.
                // With three items and two selected it is unchecked; a group with no items counts
                // as checked, because All returns true on an empty list.
                case 12:
                    var selected = this.GetTableItemsByGroupId(groupRow.GroupValue).All(i => i.IsSelected);
                    return selected;
            }

            return null;
        }

        /// <summary>
        /// Group-row editors are shown only for groups with more than one row, whatever the column,
        /// so a single-order group header stays plain.
        /// </summary>
        private bool OrdersTable_AllowGroupRowEditingInfo(TableGroupRow groupRow, int columnIndex)
        {
            return groupRow.ChildRows.Count > 1;
        }

        /// <summary>
        /// Delete on the keyboard goes through the same remove command as the menu.
        /// </summary>
        private void OrdersTableOnDeletePressed()
        {
            this.RemoveSavedOrders(this.OrdersTable.GetSelectedItems<SavedOrder>());
        }

        /// <summary>
        /// A newly added order appears checked, and the table is regrouped so it lands in its
        /// group.
        /// </summary>
        private void ManagerOnOrderAdded(object sender, SavedOrder savedOrder)
        {
            this.AddRow(savedOrder, isSelected: true);
            this.OrdersTable.Regroup();
            this.OrdersTable.UpdateAllItems(true);
        }

        /// <summary>
        /// The editors created by AddRow are kept; only the read-only state of the price and
        /// trigger-price cells is recomputed from the new values.
        /// </summary>
        private void ManagerOnOrderModified(object sender, SavedOrder savedOrder)
        {
            var row = this.OrdersTable
                .GetRows<SavedOrderTableItem>(i => i.SavedOrder.UniqueId == savedOrder.UniqueId)
                .SingleOrDefault();

            if (row != null)
            {
                this.AdditionalRowEditingInfoUpdate(row, savedOrder);
            }

            // Regrouping here moves the row if the order's group has changed.
            this.OrdersTable.Regroup();
            this.OrdersTable.UpdateAllItems(true);
        }

        private void ManagerOnOrderRemoved(object sender, SavedOrder savedOrder)
        {
            this.RemoveRow(savedOrder);
        }

        /// <summary>
        /// A NaN price or trigger price makes its cell read-only. This can override the ReadOnly =
        /// false set in AddRow.
        /// </summary>
        private void AdditionalRowEditingInfoUpdate(TableRow row, SavedOrder request)
        {
            row.cells[6].ReadOnly = double.IsNaN(request.Price);
            row.cells[7].ReadOnly = double.IsNaN(request.TriggerPrice);
        }

        /// <summary>
        /// Filters the table items by saved group id, skipping items that have no SavedOrder.
        /// </summary>
        private IList<SavedOrderTableItem> GetTableItemsByGroupId(string groupId)
        {
            var tableItems = this.OrdersTable.GetTableItems<SavedOrderTableItem>(i =>
                i.SavedOrder != null && i.SavedOrder.SavedGroupId == groupId);

            // Returns an empty list instead of null, so the All check in column 12 never gets
            // null.
            return tableItems ?? new List<SavedOrderTableItem>();
        }

        private void RemoveSavedOrders(IEnumerable<SavedOrder> savedOrders)
        {
            // This is needed to pass the orders to remove into the command.
            this.removeMenuItem.CommandParameter = new TableCommandParameters(this.OrdersTable, null, savedOrders);
            // The command runs with the parameter set just above, so this overwrites any parameter
            // left from the last context-menu opening.
            this.removeMenuItem.TryExecuteCommand();
        }
    }
}
