/*
 * Hosts a panel with a table of saved orders and an order-entry form shown to its right.
 * Initialize creates one SavedOrdersManager and hands it to both the view and the view model. The
 * settings combine the base settings, the table settings and the manager settings, which sit in a
 * hidden group. When the view model's ShowOe changes, the "nooe" class is toggled and the table
 * margin is recomputed. Linking uses the table as its source, and the first selected saved order
 * supplies the order type and parameters.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using OrderEntryPanel.Business;
using OrderEntryPanel.Models.SavedOrders;
using OrderEntryPanel.ViewModels;
using OrderEntryPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using Linking = TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using Size = System.Drawing.Size;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrderEntryPanel
{
    public class MultipleOrderEntryPanel : RegularOrderEntryPanel<MultipleOrderEntryViewModel, MultipleOrderEntryView>, ITablePlugin
    {
        /// <summary>
        /// Horizontal space kept beside the orders table for the form while ShowOe is true.
        /// </summary>
        private const int OE_WIDTH = 324;

        private const string NO_OE_CLASS = "nooe";
        private const string PANEL_BODY_ID = "panelBody";

        private SavedOrdersManager savedOrdersManager;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = nameof(MultipleOrderEntryPanel),
                Title = loc.key("Multiple order entry"),
                ShortName = "MOE",
                FolderName = nameof(OrderEntryPanel),
                TemplateName = "layoutMultiple.html",
                Group = PluginGroup.Trading,
                SortIndex = 10,
                AllowSettings = true,
                HelpURL = "https://help.mitano.com/trading-panels/multiple-order-entry",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    AllowDrop = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterParent,
                    AllowFullScreenButton = false,
                },
                CustomProperties = new Dictionary<string, object>
                {
                    { "SYMBOL_PROVIDER", true },
                    { "ALLOW_MANUAL_CREATION", true },
                },
                AllowSaveSymbolAndAccountToTemplate = true
            };
        }

        /// <summary>
        /// Default size is three units wide and two units high.
        /// </summary>
        public override Size DefaultSize { get => new Size(this.UnitSize.Width * 3, this.UnitSize.Height * 2); }

        public override bool AllowSaveTemplates => false;

        public override IList<SettingItem> Settings
        {
            get
            {
                // The getter dereferences savedOrdersManager, so it assumes Initialize has already
                // run.
                var settings = base.Settings;

                if (this.View != null)
                {
                    settings.AddRange(this.View.OrdersTable.Settings);
                }

                settings.Add(new SettingItemGroup("savedOrdersManager", this.savedOrdersManager.Settings) { VisibilityMode = VisibilityMode.Hidden });

                return settings;
            }

            set
            {
                base.Settings = value;

                // The manager settings are restored only when the hidden group exists and holds a
                // setting list. Otherwise they stay unchanged. The table always receives the whole
                // list.
                if (value.GetItemByName("savedOrdersManager")?.Value is IList<SettingItem> savedOrdersSetting)
                {
                    this.savedOrdersManager.Settings = savedOrdersSetting;
                }

                if (this.View?.OrdersTable != null)
                {
                    this.View.OrdersTable.Settings = value;
                }
            }
        }

        /// <inheritdoc cref="ITablePlugin.Table"/>
        public Table Table => View?.OrdersTable;

        private protected override bool IsOrderParametersLinkingAllowed => false;

        public override void Initialize()
        {
            base.Initialize();

            // This comes after base.Initialize because the base creates View and ViewModel, and
            // both receive this manager.
            this.savedOrdersManager = new SavedOrdersManager();

            this.View.SetSavedOrdersManager(this.savedOrdersManager);
            this.View.NoDataGlyph = "\uE903";
            this.View.OrdersTable.ContextMenuReady += OrdersTableOnContextMenuReady;

            this.ViewModel.SetSavedOrdersManager(this.savedOrdersManager);
            this.ViewModel.Window = this.Window;
            // Lets the view model open context menus through the panel, just as the table does
            // through OrdersTableOnContextMenuReady.
            this.ViewModel.ShowContextMenu = ShowContextMenu;
            this.ViewModel.PanelId = this.ID;
            // ShowOe is set before PropertyChanged is subscribed, so this initial value does not
            // run the handler. The form starts visible, and the table margin reserves OE_WIDTH.
            this.ViewModel.ShowOe = true;

            this.ViewModel.PropertyChanged += this.ViewModelOnPropertyChanged;
        }

        /// <summary>
        /// Symbol, account and order-parameter links are published from the table rather than from
        /// the form.
        /// </summary>
        private protected override void AddLinkingService() => RegisterService<LinkingPluginService>(s =>
        {
            s.AllowedScopes = new[]
            {
                LinkingScope.Symbol,
                LinkingScope.Account,
                LinkingScope.OrderParameters,
            };
        }).UseTableAsSource();

        private protected override void OnPopulate(PluginParameters args = null)
        {
            base.OnPopulate(args);

            // The table is filled after the base has populated the model and the form.
            View.PopulateTable();
        }

        public override ConnectionDependency GetConnectionStateDependency()
        {
            return new ConnectionDependency
            {
                Behavior = ConnectionDependencyBehavior.WarningIfAnyDependentConnectionIsDisconnected,
                DependentConnectionsIds = this.savedOrdersManager?.SavedOrders?
                    .Select(o => o.Symbol?.ConnectionId)
                    .Distinct()
                    .ToArray() ?? new string[0]
            };
        }

        public override void Dispose()
        {
            // Unsubscribes before base.Dispose disposes the view model. The manager is disposed
            // last.
            this.ViewModel.PropertyChanged -= this.ViewModelOnPropertyChanged;

            base.Dispose();
            this.savedOrdersManager?.Dispose();
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (View?.OrdersTable != null)
            {
                // For example, with the form shown, 324 and the fixed 50 are added to the
                // non-client margin. With the form hidden, only 50 is added.
                int rightMargin = this.ViewModel.ShowOe ? OE_WIDTH : 0;

                this.View.OrdersTable.Layout.Margin = this.NonClientMargin.Add(rightMargin, 0, 0, 50);
            }
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // The table handles the key before the base panel does.
            this.View.OrdersTable.ProcessKeyDown(ev);

            base.OnKeyDown(ev);
        }

        private void ViewModelOnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(OrderEntryPanel.ViewModels.MultipleOrderEntryViewModel.ShowOe))
            {
                // The HTML update and relayout run through Window.Invoke and are skipped when
                // there is no window. ShowOe true removes "nooe", and false adds it.
                this.Window?.Invoke(() =>
                {
                    this.Window.Browser.UpdateHtml(PANEL_BODY_ID, ViewModel.ShowOe ? HtmlAction.RemoveClass : HtmlAction.AddClass, NO_OE_CLASS);

                    OnLayoutUpdated();
                });
            }
        }

        private void OrdersTableOnContextMenuReady(NativeContextMenu menu)
        {
            ShowContextMenu(menu);
        }

        private protected override OrderEntryLinkingArgument GetOrderEntryLinkingArgument()
        {
            // Only the first selected row is used. With no selection, or a row without a saved
            // order, null is returned.
            if (this.View?.OrdersTable?.SelectedItems?.FirstOrDefault() is SavedOrderTableItem item && item.SavedOrder != null)
            {
                return new OrderEntryLinkingArgument()
                {
                    OrderType = item.SavedOrder.OrderType,
                    OrderParameters = item.SavedOrder.AdditionalParameters
                };
            }

            return null;
        }
    }
}
