/*
 * Registers a working-orders panel plugin and makes its table rows SymphonyOrderTableItem objects.
 * GetInfo describes the plugin to the platform: localized title, portfolio group, layout template
 * and folders, window parameters, and a custom property allowing manual creation. CreateTableItem
 * builds one row per order.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Orders.ObroVan
{
    public class SymphonyOrdersPanel : OrdersPanel
    {
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = nameof(SymphonyOrdersPanel),
                Title = loc.key("Working orders"),
                Group = PluginGroup.Portfolio,
                FolderName = "OrdersPanel",
                DefaultsFolderName = "OrdersPanel",
                TemplateName = "ordersLayout.html",
                ShortName = "Ord",
                SortIndex = 20,
                HelpURL = "https://help.tradingapp.example/portfolio-panels/working-orders",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    BrowserUsageType = BrowserUsageType.HeaderAndData
                },
                CustomProperties = new()
                {
                    { "ALLOW_MANUAL_CREATION", true}
                }
            };
        }

        protected override TableItem AssociatedTableItem => new SymphonyOrderTableItem();

        /// <summary>
        /// Each row gets the time format that TimeAdditionalColumnSettings holds when the row is
        /// created.
        /// </summary>
        protected override OrderTableItem CreateTableItem(IOrder order)
        {
            return new SymphonyOrderTableItem(order, TimeAdditionalColumnSettings.CurrentTimeFormat);
        }
    }
}
