/*
 * Replays a finished backtest by opening a technical backtester connection whose data directory is
 * the result's folder. Start creates a connection named after the metadata id, points
 * DataDirectoryPath at the result folder, passes the environment's symbols keyed by unique id as
 * the history source, and connects. Stop disconnects and removes that connection. Progress always
 * reports complete at the environment's end date, and the menu offers connect or disconnect
 * depending on whether a connection exists.
 */
using EmulatorBasedHelper;
using SimulationEnvironmentControls.Models;
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace BacktestOptimizePanel
{
    /// <summary>
    /// Start connection with Data directory pointes to saved backtesting results snapshot
    /// </summary>
    internal sealed class BacktestingResultVisualizationInteraction : BacktestingResultInteractionBase
    {
        public override float CurrentProgressValuePercent => 1f;
        public override DateTime CurrentProgressValueDate => backtestResult.backtestingEnvironment.To;

        public override bool IsVisualizationActive => currentBacktesterConnection != null;

        public BacktestingResultVisualizationInteraction(BacktestResult backtestResult) : base(backtestResult)
        {

        }
        public override void Start()
        {
            // At most one connection per interaction; Start does nothing while one exists.
            if (currentBacktesterConnection != null) return;
            ConnectionInfo connectionInfo = Core.Instance.Connections.CreateTechnicalConnectionInfo("Backtesting result " + backtestResult.Metadata.Id, "BacktestResultVendor", backtestResult.Metadata.Id);
            Connection connection = Core.Instance.Connections.CreateConnection(connectionInfo);
            currentBacktesterConnection = connection;
            connection.Type = ConnectionType.Backtester;
            // The settings are edited here and then assigned back to the connection before Connect
            // is called.
            System.Collections.Generic.IList<SettingItem> settings = connection.Settings;

            // Each setting is changed only when it is found with the expected type; otherwise it
            // is skipped without error.
            if (settings.GetItemByName(nameof(BacktesterConnection.DataDirectoryPath)) is SettingItemString settingItemString)
            {
                settingItemString.Value = backtestResult.folderToSave; ;
            }
            if (settings.GetItemByName(nameof(BacktesterConnection.HistorySource)) is SettingItemObject settingItemObject)
            {
                backtestResult.backtestingEnvironment.RefreshSymbols();
                // ToDictionary throws if two symbol items share a UniqueId.
                settingItemObject.Value = backtestResult.backtestingEnvironment.SymbolItems.ToDictionary(x => x.UniqueId, x => x.Symbol);
            }
            connection.Settings = settings;
            connection.Connect();
        }
        public override void Stop()
        {
            if (currentBacktesterConnection == null) return;
            currentBacktesterConnection.Disconnect();
            Core.Instance.Connections.RemoveConnection(currentBacktesterConnection);
            // Clearing the field lets a later Start open a new connection and makes
            // IsVisualizationActive false.
            currentBacktesterConnection = null;
        }
        public override NativeContextMenu GetVisualizationMenu()
        {
            NativeContextMenu menu = new NativeContextMenu()
            {
                Items =
                {
                    new NativeMenuItem
                    {
                           // Each Enabled flag is computed when the menu is built and does not
                           // track later connection changes.
                           Text = "Connect for visualization".LocalizedS(),
                           Action = _=>Start(),
                           Enabled = !IsVisualizationActive
                    },
                     new NativeMenuItem
                    {
                           Text = "Disconnect from visualization".LocalizedS(),
                           Action = _=>Stop(),
                           Enabled = IsVisualizationActive
                    },
                    new NativeMenuSeparator()
                }
            };
            // Items from the base class follow the separator.
            menu.Items.AddRange(GetMenuItems());
            return menu;
        }


    }
}
