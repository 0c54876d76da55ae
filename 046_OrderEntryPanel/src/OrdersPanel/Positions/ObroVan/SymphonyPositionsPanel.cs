/*
 * Extends the positions panel with three context-menu actions and uses SymphonyPositionTableItem
 * rows. The actions convert a position to another product code, break even on a profitable
 * position, and send a request to the first connected connection whose vendor name matches the
 * constant. Initialize creates the menu items once. Each time the menu opens, ShowContextMenu
 * rebuilds the Convert submenu and recomputes enabled states from the current selection, then lets
 * the base add its own items. Click handlers read the selection again when invoked and act only
 * when exactly one open position is selected.
 */
using OrdersPanel.Positions.Extensions;

namespace OrdersPanel.Positions.ObroVan
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using OrdersPanel.Common;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    public sealed class SymphonyPositionsPanel : PositionsPanel
    {
        /// <summary>
        /// Compared with each connection's VendorName, both to enable Refresh All and to pick the
        /// connection it targets.
        /// </summary>
        private const string SYMPHONY_VENDOR_NAME = "Symphony";
        private NativeMenuItem convertPositionMI;
        private NativeMenuItem refreshAllMI;
        private NativeMenuItem customBreakevenPositionMI;

        /// <summary>
        /// Hides the base GetInfo with this panel's registration; DefaultsFolderName reuses the
        /// base panel's name.
        /// </summary>
        public new static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = nameof(SymphonyPositionsPanel),
                Title = loc.key("Positions"),
                FolderName = "OrdersPanel",
                DefaultsFolderName = nameof(PositionsPanel),
                TemplateName = "positionsLayout.html",
                Group = PluginGroup.Portfolio,
                ShortName = "Pos",
                SortIndex = 10,
                HelpURL = "https://help.tradingplatform.example/portfolio-panels/positions",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    BrowserUsageType = BrowserUsageType.Trades
                },
                CustomProperties = new Dictionary<string, object>()
                {
                    { "ALLOW_MANUAL_CREATION", true }
                },
            };
        }

        /// <summary>
        /// Runs base initialization before touching table and contextMenuManager. Convert gets no
        /// Action of its own, because its submenu is filled in ShowContextMenu.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            convertPositionMI = new NativeMenuItem()
            {
                Text = loc._("Convert")
            };
            table.ContextMenuItems.Add(convertPositionMI);

            refreshAllMI = new NativeMenuItem()
            {
                Text = loc._("Refresh All"),
                Action = new NativeMenuItemHandler(RefreshAll),
            };
            table.ContextMenuItems.Add(refreshAllMI);

            customBreakevenPositionMI = new NativeMenuItem()
            {
                Text = loc._("Place at Breakeven"),
                Action = new NativeMenuItemHandler(CustomBreakEven)
            };
            table.ContextMenuItems.Add(customBreakevenPositionMI);

            // Turns on the table's total row; base columns 10 to 12 get totals here, alongside the
            // two MTM columns flagged in the row definitions.
            table.ShowTotal = true;
            // Grand totals
            table.columns[10].ShowTotal = true;
            table.columns[11].ShowTotal = true;
            table.columns[12].ShowTotal = true;

            ((ContextMenuManager)contextMenuManager).modifySLToBreakevenMI.Visible = false;
        }

        /// <summary>
        /// Returns a new, unbound row each time it is read.
        /// </summary>
        protected override TableItem AssociatedTableItem => new SymphonyPositionTableItem();

        /// <summary>
        /// Each row takes the time format current at the moment it is created.
        /// </summary>
        protected override PositionTableItem CreateTableItem(Position position)
        {
            return new SymphonyPositionTableItem(position, TimeAdditionalColumnSettings.CurrentTimeFormat);
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            List<Position> list = table.GetSelectedPositions();

            try
            {
                // The submenu is replaced on every opening so that items from a previous selection
                // do not linger.
                this.convertPositionMI.Items = new List<NativeMenuItem>();

                string Text = loc._("Convert to");
                // Product codes come from the first selected position only, as a comma-separated
                // string: "MIS,NRML" yields two items, each converting to its own code because the
                // foreach variable is captured per iteration. Entries are not trimmed, so " NRML"
                // keeps its leading space.
                if (list.Count > 0 && list[0].AdditionalInfo != null && list[0].AdditionalInfo.TryGetItem("Convert to possible values", out AdditionalInfoItem value))
                {
                    string[] productCodes = value.Value.ToString().Split(',');

                    foreach (string productCode in productCodes)
                    {
                        NativeMenuItem item = new NativeMenuItem
                        {
                            Text = productCode,
                            Action = (NativeMenuItemHandler)((NativeMenuItem item) => ConvertPosition(productCode))
                        };

                        this.convertPositionMI.Items.Add(item);
                    }
                }

                this.convertPositionMI.Text = Text;
                // Convert is enabled only for a single selection, even though the submenu is built
                // whenever at least one row is selected.
                this.convertPositionMI.Enabled = list.Count == 1;

                // Breakeven requires exactly one selected position with GrossPnL strictly above
                // zero; a null GrossPnL or a PnL of zero disables it.
                this.customBreakevenPositionMI.Enabled = list.Count == 1 && list[0].GrossPnL is not null && list[0].GrossPnL.Value > 0;

            }
            catch (Exception ex)
            {
                // The exception is logged and swallowed so the menu still opens, keeping whatever
                // state was set before the failure.
                Core.Instance.Loggers.Log(ex);
            }

            try
            {
                // Refresh All is enabled only while a connection with the matching vendor name is
                // connected.
                this.refreshAllMI.Enabled = Core.Instance.Connections.Connected.FirstOrDefault(c => c.VendorName == SYMPHONY_VENDOR_NAME) != null;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            base.ShowContextMenu(contextMenu);
        }

        private void ConvertPosition(string productCode)
        {
            // The selection is read again at click time and may differ from when the menu was
            // built; anything other than one open position is ignored.
            List<Position> list = table.GetSelectedPositions();

            if (list == null || list.Count != 1)
                return;

            // Opens the conversion screen with the position under PARAMETER and the chosen code
            // under PARAMETER2; the marker is built from the position's Id.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ConvertPositionScreen",
                Parameters = new PluginParameters("PARAMETER", list[0]).Add("PARAMETER2", productCode),
                Marker = "convertPosition " + list[0].Id
            });
        }

        private void CustomBreakEven(NativeMenuItem item)
        {
            List<Position> list = table.GetSelectedPositions();

            if (list == null || list.Count != 1)
                return;

            var position = list[0];
            List<SettingItem> additionalParameters = null;

            // When the position carries a product code, it is passed to BreakEven as a single
            // Product code selector setting; otherwise additionalParameters stays null. The value
            // is cast to string, so a non-string entry throws InvalidCastException.
            if (position.AdditionalInfo != null && position.AdditionalInfo.TryGetItem("Product code", out AdditionalInfoItem item2))
            {
                additionalParameters = new List<SettingItem>
                {
                     new SettingItemSelectorLocalized("Product code", new SelectItem("", (string)item2.Value), new List<SelectItem>(), 0)
                };
            }

            string question = string.Format(loc.key("Are you sure want to break even position on {0}?"), position.Symbol);

            // BreakEven runs on a thread-pool task only after the user answers Yes. The task is
            // discarded, so its result and any exception are not observed here.
            Application.Instance.Notifications.ShowConfirmation(question, (MessageBoxCallback)delegate (MessageBoxResult arg)
            {
                if (arg == MessageBoxResult.Yes)
                {
                    _ = Task.Run(() => Core.Instance.AdvancedTradingOperations.BreakEven(position, additionalParameters, nameof(SymphonyPositionsPanel)));
                }
            }, "ConfirmHotButtonAction");
        }

        private void RefreshAll(NativeMenuItem item)
        {
            // Takes the first connected connection with the vendor name; with none, nothing is
            // sent.
            var connection = Core.Instance.Connections.Connected.FirstOrDefault(c => c.VendorName == SYMPHONY_VENDOR_NAME);

            if (connection == null)
                return;

            // Sends ClosePositionRequestParameters with Position set to null to that connection on
            // a background task, without awaiting it.
            _ = Task.Factory.StartNew(() => Core.Instance.SendCustomRequest(connection.Id, new ClosePositionRequestParameters() { Position = null }));
        }
    }
}
