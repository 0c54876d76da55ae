/*
 * Adapts a table to ICustomizable by forwarding reads and writes of Settings straight to the
 * wrapped table, holding no settings of its own.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace ChartPanel.PowerTrades
{
    internal class PowerTradesTableSettingsWrapper : ICustomizable
    {
        private readonly Table table;

        public PowerTradesTableSettingsWrapper(Table table)
        {
            this.table = table;
        }

        public IList<SettingItem> Settings
        {
            get { return table.Settings; }
            set { table.Settings = value; }
        }
    }
}
