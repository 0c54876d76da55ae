/*
 * A plugin panel shows working orders and local orders as rows of a table built on BaseClass.
 * Initialize configures columns, subscribes to core order events and local-order updates, builds
 * the context menu and registers the linking service with the table as its source. Populate then
 * fills the table through DataObjectFilter, the event handlers add and remove rows afterwards, and
 * Dispose drops the subscriptions. Initialize has to run before any row is created, because
 * CreateTableItem reads TimeAdditionalColumnSettings. Linking members answer linked panels with
 * the selected order's parameters or account.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OrdersPanel.Common;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Services;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Orders
{
    public class OrdersPanel : BaseClass, ILinkable, ILinkingArgumentProvider
    {
        /// <summary>
        /// Static, so every panel instance shares the same hotkey objects.
        /// </summary>
        public static List<Hotkey> Hotkeys { get; } = new List<Hotkey>
        {
            new CloseSelectedOrdersHotkey(),
            new CloseAllOrdersHotkey(),
            new ModifyOrderHotkey(),
            new ChangeToMarketHotkey(),
            new CloseBuyOrdersHotkey(),
            new CloseSellOrdersHotkey(),
            new CloseLimitsOrdersHotkey(),
            new CloseStopsOrdersHotkey(),
            new CloseDaysOrdersHotkey(),
            new CloseGTCsOrdersHotkey(),
            new CloseSymbolOrdersHotkey()
        };

        /// <summary>
        /// Name and FolderName both come from the class name, so renaming the class changes how the
        /// plugin is registered.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = nameof(OrdersPanel),
                Title = loc.key("Working orders"),
                Group = PluginGroup.Portfolio,
                FolderName = nameof(OrdersPanel),
                TemplateName = "ordersLayout.html",
                ShortName = "Ord",
                SortIndex = 20,
                HelpURL = "https://help.example/portfolio-panels/working-orders",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    BrowserUsageType = BrowserUsageType.TemplateOnly
                },
                CustomProperties = new Dictionary<string, object>
                {
                    { "ALLOW_MANUAL_CREATION", true }
                }
            };
        }

        /// <summary>
        /// Reads the table's selection at the moment of access.
        /// </summary>
        public List<IOrder> SelectedOrders => table.GetSelectedItems<IOrder>();

        protected override TableItem AssociatedTableItem => new OrderTableItem();


        protected override HotButtonsDescription HotButtonsDescription => new OrdersHotButtonsDescription(table);
        protected override string DoubleClickActionSettingItemText => "Cancel order by double click";

        /// <summary>
        /// Stays null until Initialize; CreateTableItem dereferences it, so creating a row earlier
        /// throws NullReferenceException.
        /// </summary>
        protected TimeAdditionalColumnSettings TimeAdditionalColumnSettings;
        public override void Initialize()
        {
            base.Initialize();

            TimeAdditionalColumnSettings = new TimeAdditionalColumnSettings();
            TimeAdditionalColumnSettings.TimeFormatChanged += TimeFormatChanged;

            table.AllowShowUnit = true;
            // Columns are indexed by casting OrderTableColumn to int, so the enum order has to
            // match the table's column order.
            table.columns[(int)OrderTableColumn.TrailingStop].QuickTableColumnRenderer = new OrdersTrailingStopColumnRenderer();
            table.columns[(int)OrderTableColumn.UpdatingTime].AdditionalSettings = TimeAdditionalColumnSettings;

            // Each subscription here has a matching unsubscription in Dispose; adding one without
            // the other keeps the panel referenced by Core.
            Core.Instance.OrderAdded += Instance_OrderAdded;
            Core.Instance.OrderRemoved += Instance_OrderRemoved;
            Core.Instance.LocalOrders.Updated += LocalOrdersOnUpdated;

            contextMenuManager = new ContextMenuManager(table);
            contextMenuManager.Initialize();
            contextMenuManager.IsAllowDoubleClickAction = IsAllowDoubleClickAction;
            
            // Symbol is allowed as a scope but TryGetLinkingArgument returns false for it,
            // answering only OrderParameters and Account.
            RegisterService<LinkingPluginService>(s =>
                {
                    s.AllowedScopes = new LinkingScope[] { LinkingScope.Symbol, LinkingScope.Account, LinkingScope.OrderParameters, };
                })
                .UseTableAsSource();
        }

        public override void Populate(PluginParameters? args = null)
        {
            // Base population receives null on purpose; the arguments are handled only here.
            base.Populate(null);

            if (args != null)
            {
                //used to set preset in orders panel service order widgets and hide order properties from widgets
                var excludedButtonsList = args.GetParam("ExcludedButtonsList") as List<string>;

                if (excludedButtonsList != null)
                    hotButtons.ExcludeButtons(excludedButtonsList);
            }

            PopulateTable(() =>
            {
                foreach (var order in Core.Instance.GetOrdersAndLocalOrders())
                {
                    // A row is added only when a filter exists and accepts the order, so a null
                    // filter leaves the table empty.
                    if (DataObjectFilter != null && DataObjectFilter.Invoke(order))
                        table.AddItem(CreateTableItem(order));
                }

            });

        }

        public override void Dispose()
        {
            Core.Instance.OrderAdded -= Instance_OrderAdded;

            Core.Instance.OrderRemoved -= Instance_OrderRemoved;
            Core.Instance.LocalOrders.Updated -= LocalOrdersOnUpdated;
            // TimeAdditionalColumnSettings is null if Initialize never ran, hence the check before
            // unsubscribing.
            if (TimeAdditionalColumnSettings != null)
            {
                TimeAdditionalColumnSettings.TimeFormatChanged -= TimeFormatChanged;
            }
            base.Dispose();
        }
        #region Handle core events
        /// <summary>
        /// The filter is rechecked before removal, and rows are found by UniqueId.
        /// </summary>
        private void Instance_OrderRemoved(Order order)
        {
            if (DataObjectFilter != null && DataObjectFilter.Invoke(order))
                table.RemoveItem(order.UniqueId);
        }

        private void Instance_OrderAdded(Order order)
        {
            if (DataObjectFilter != null && DataObjectFilter.Invoke(order))
                table.AddItem(CreateTableItem(order));
        }

        private void LocalOrdersOnUpdated(object sender, TradingPlatform.BusinessLayer.LocalOrders.LocalOrderEventArgs e)
        {
            // Any lifecycle other than Removed goes through AddItem with a freshly built row.
            if (e.Lifecycle == EntityLifecycle.Removed)
            {
                if (DataObjectFilter != null && DataObjectFilter.Invoke(e.LocalOrder))
                    table.RemoveItem(e.LocalOrder.UniqueId);
            }
            else if (DataObjectFilter != null && DataObjectFilter.Invoke(e.LocalOrder))
                table.AddItem(CreateTableItem(e.LocalOrder));
        }
        #endregion Handle core events



        #region Linking
        /// <summary>
        /// Both the state and the event below forward to the service fetched on each access.
        /// </summary>
        public LinkingState LinkingState => GetService<LinkingPluginService>().LinkingState;

        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => GetService<LinkingPluginService>().LinkingStateChanged += value;
            remove => GetService<LinkingPluginService>().LinkingStateChanged -= value;
        }

        /// <summary>
        /// OrderParameters and Account report true even when nothing is selected, with argument
        /// left null; every other scope returns false.
        /// </summary>
        public bool TryGetLinkingArgument(LinkingScope scope, out object? argument)
        {
            argument = null;
            switch (scope)
            {
                case OrderParametersLinkingScope:
                    // PlaceOrderRequestParameters is built from the order only to take its
                    // AdditionalParameters for the linked entry.
                    if (Table?.SelectedItems?.FirstOrDefault() is OrderTableItem orderRow && orderRow.DataObject is IOrder order)
                        argument = new OrderEntryLinkingArgument
                        {
                            OrderType = order.OrderType,
                            OrderParameters = new PlaceOrderRequestParameters(order).AdditionalParameters
                        };
                    return true;
                case AccountLinkingScope:
                    // This needs a concrete Order, so a row whose data object is an IOrder of
                    // another type yields a null argument.
                    if (Table?.SelectedItems?.FirstOrDefault() is OrderTableItem rowItem && rowItem.DataObject is Order itemOrder)
                        argument = itemOrder.Account;
                    return true;
            }
            return false;
        } 
        #endregion

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // The manager is updated before the base class builds the menu, so the menu reflects
            // its current state.
            contextMenuManager.OnShowContextMenu();

            base.ShowContextMenu(contextMenu);
        }
        private void TimeFormatChanged()
        {
            // Existing rows keep the format they were created with, so the new format is pushed to
            // each row before the table is redrawn.
            foreach (var row in table.RowsArray)
            {
                var oti = row.item as OrderTableItem;
                if (oti != null)
                {
                    oti.TimeFormat = TimeAdditionalColumnSettings.CurrentTimeFormat;
                }
            }
            table?.UpdateAllItems();
        }

        /// <summary>
        /// Virtual so a derived panel can supply its own row type; new rows take the time format
        /// current at creation.
        /// </summary>
        protected virtual OrderTableItem CreateTableItem(IOrder order) => new OrderTableItem(order, TimeAdditionalColumnSettings.CurrentTimeFormat);
    }
}
