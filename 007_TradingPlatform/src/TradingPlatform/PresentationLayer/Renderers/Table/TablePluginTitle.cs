/*
 * A plugin title backed by a table. Text reads the table's header text again on every access, the
 * update type requests timer-driven refreshes, and the title type is Add.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class TablePluginTitle : ICustomPluginTitle
    {
        Table selectedTable;
        public string Text { get { return selectedTable.GetHeaderText(); } }
        public ICustomPluginTitleUpdateType UpdateType { get { return ICustomPluginTitleUpdateType.ByTimer; } }
        public ICustomPluginTitleType Type { get { return ICustomPluginTitleType.Add; } }

        public TablePluginTitle(Table currentInstrument)
        {
            // The table must be non-null, because Text dereferences it without a check.
            this.selectedTable = currentInstrument;
        }
    }
}
