/*
 * Builds a watchlist panel that shows screener results. It hides the add-symbol and lock controls
 * and exposes export data, alerts, table settings and the title as shared members. Populate can
 * clear the table, pass the symbol list to the base watchlist, set the empty-table message, and
 * rebuild one extra column per screener operand from a values-by-symbol map. Action-button clicks
 * and selection changes are raised as the two events listed in SupportedEvents.
 */
using System.Collections.Generic;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace WatchlistPanel.ScreenerWatchlist
{
    public class ScreenerWatchlistPanel : Watchlist
    {
        /// <summary>
        /// The operand columns added by the last Populate, kept so that the next one can remove and
        /// dispose exactly those columns.
        /// </summary>
        private readonly List<TableColumnCustom> customColumnsCache;

        public static PluginInfo GetInfo()
        {
            NativeWindowParameters windowParams = NativeWindowParameters.Panel;
            windowParams.AllowDrop = true;
            windowParams.ShowInTaskbar = false;
            windowParams.HeaderVisible = false;
            windowParams.BrowserUsageType = BrowserUsageType.Default;

            return new PluginInfo
            {
                Name = "ScreenerWatchlistPanel",
                Group = PluginGroup.Instruments,
                Title = loc.key("Screener watchlist"),
                FolderName = "WatchlistPanel",
                ShortName = "SW",
                WindowParameters = windowParams,
                CustomProperties = new Dictionary<string, object>(),
                SupportedEvents = new[] { "OnActionButtonClick", "SelectedSymbolChanged" }
            };
        }

        [SharedMember]
        public ExporterData ScreenerExportData => GetExportData();

        [SharedMember]
        public List<AlertData> ScreenerTableAlertsData
        {
            get => TableAlertsData;
            set => TableAlertsData = value;
        }

        [SharedMember]
        public IList<SettingItem> TableSettings
        {
            get => table.Settings;
            set => table.Settings = value;
        }

        [SharedMember]
        public ICustomPluginTitle ScreenerCustomTitle => CustomPluginTitle;

        public ScreenerWatchlistPanel()
        {
            this.customColumnsCache = new List<TableColumnCustom>();
        }

        public override void Initialize()
        {
            base.Initialize();

            // The panel is fed by its Populate parameters, so the manual add and lock controls are
            // hidden, both in the panel and in the toolbar.
            addSymbols.Visible = false;
            lockPanel.Visible = false;
            this.addInstrumentToolbarItem.Visible = false;
            this.lockPanelToolbarItem.Visible = false;

            this.symbolListContextMenuManager.OnlySaveSymbolList = true;

            Table.SelectionChanged += TableOnSelectionChanged;
        }

        public override void Populate(PluginParameters args = null)
        {
            // ClearTable is optional: a missing parameter or one of another type counts as false.
            bool clearTable = (args?.GetParam("ClearTable") as bool?) ?? false;
            if (clearTable)
            {
                ClearAllSymbols();
            }

            // The base watchlist is repopulated only for null args or when PARAMETER is present,
            // so calls that carry only messages or operand values leave the symbol list as it is.
            if (args == null || args?.GetParam("PARAMETER") != null)
            {
                base.Populate(args);
            }

            if (args?.GetParam("TableMessage") is string message)
            {
                this.table.NoDataMessage = message;
            }

            if (args?.GetParam("TableMessageComment") is string comment)
            {
                this.table.NoDataComment = comment;
            }

            // Operand columns are rebuilt only when OperandNames and OperandValuesBySymbolId are
            // both present with these exact types; otherwise the existing columns stay.
            if (args?.GetParam("OperandNames") is string[] operands)
            {
                if (args?.GetParam("OperandValuesBySymbolId") is IDictionary<string, IDictionary<string, object>> valuesBySymbolId)
                {
                    // The old columns are removed and disposed before any new ones are built, so
                    // columns never pile up across calls.
                    foreach (TableColumnCustom customColumn in this.customColumnsCache)
                    {
                        table.RemoveCustomColumn(customColumn);
                        customColumn.Dispose();
                    }

                    this.customColumnsCache.Clear();

                    // Transpose [symbol id, operand name, value] to [operand name, symbol id, value]
                    var transposedValuesByOperandName = new Dictionary<string, IDictionary<string, object>>();
                    // For example, {"A": {"RSI": 30}, "B": {"RSI": 70}} becomes {"RSI": {"A": 30,
                    // "B": 70}}, which is the shape each column takes.
                    foreach (var valueBySymbolId in valuesBySymbolId)
                    {
                        foreach (var valueByOperand in valueBySymbolId.Value)
                        {
                            if (! transposedValuesByOperandName.TryGetValue(valueByOperand.Key, out IDictionary<string, object> operandValues))
                            {
                                transposedValuesByOperandName[valueByOperand.Key] = operandValues = new Dictionary<string, object>();
                            }

                            operandValues[valueBySymbolId.Key] = valueByOperand.Value;
                        }
                    }

                    // Columns follow the order of OperandNames. A name with no values, or with an
                    // empty map, gets no column, and names that appear only in the values are
                    // ignored.
                    foreach (string operand in operands)
                    {
                        if (transposedValuesByOperandName.TryGetValue(operand, out IDictionary<string, object> operandValuesBySymbolId) && operandValuesBySymbolId.Count > 0)
                        {
                            var column = new ScreenerOperandValueTableItem(this.table, operand, operandValuesBySymbolId)
                            {
                                DisplayIndex = table.columns.Count
                            };

                            this.customColumnsCache.Add(column);
                            table.AddCustomColumn(column);
                        }
                    }

                    // One refresh after all columns are added lets the rows pick up the new cell
                    // values.
                    table.UpdateAllItems();
                }
            }
        }

        public override IList<SettingItem> Settings
        {
            // Each read returns a new list built from a SettingsHolder over the base settings, so
            // changing the returned list does not change the panel.
            get => new SettingsHolder(base.Settings).Values.ToList();
            set => base.Settings = value;
        }

        protected override void ActionButton_Click(string pluginName, PluginParameters pluginParameters)
        {
            // Instead of handling the click itself, the panel passes the plugin name and its
            // parameters on as the OnActionButtonClick event.
            RizeEvent("OnActionButtonClick", pluginName, pluginParameters);
        }

        private void TableOnSelectionChanged(object sender, System.EventArgs e)
        {
            if (!(sender is Table eventTable))
                return;

            // Only the first selected item is reported, and an event from a sender that is not a
            // Table is ignored.
            var item = eventTable.SelectedItems?.FirstOrDefault();
            // Items that carry no current symbol raise no event.
            if (!(item is ICurrentSymbol symbol) || symbol.CurrentSymbol == null)
                return;

            RizeEvent("SelectedSymbolChanged", symbol.CurrentSymbol);
        }
    }
}
