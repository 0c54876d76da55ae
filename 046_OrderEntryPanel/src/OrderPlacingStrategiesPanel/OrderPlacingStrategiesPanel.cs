/*
 * Shows the platform's created order placing strategies in a table with a toolbar and context
 * menu, and shows the logs of the selected strategy in a second table below a splitter. Populate
 * rebuilds the rows from Core.Instance.OrderPlacingStrategies.Created, and the creation and
 * removal handlers add or drop single rows. Cancel and remove actions pick their targets with the
 * same Running/Stopping tests that enable the matching menu items and toolbar buttons, then run
 * Cancel or Remove on a background task. Log visibility and the height ratio between the two
 * tables are saved through Settings and restored by rebuilding the window grid.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules;
using TradingPlatform.BusinessLayer.Utils;
using static TradingPlatform.PresentationLayer.Renderers.Table.ControlType;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace OrderPlacingStrategiesPanel
{
    using static TradingPlatform.PresentationLayer.Plugins.NativeGridItemDefinitionDefinition;
    using static TradingPlatform.PresentationLayer.Plugins.NativeVerticalAlignment;
    using static TradingPlatform.PresentationLayer.Plugins.NativeWindowParameters;
    using static TradingPlatform.PresentationLayer.Renderers.Table.ControlType;

    public partial class OrderPlacingStrategiesPanel : TablePlugin
    {
        // The grid rows the panel lays out: auto-sized, or stretched (star) by their size.
        private const bool Auto = true, Star = false;

        /// <summary>
        /// Lower table holding the log entries of the strategy selected in the main table; its
        /// Layout.Visible is the only store behind ShowLogsTable.
        /// </summary>
        private TradingPlatform.PresentationLayer.Renderers.Table.Table logsTable;

        /// <summary>
        /// The strategy whose NewLog event the panel is subscribed to, kept so the handler can be
        /// detached when the selection moves; without it, logs of an earlier selection would keep
        /// arriving in the log table.
        /// </summary>
        private OrderPlacingStrategy prevSelected;

        private ToolBarRenderer toolBarRenderer;
        private ToolBarRendererButtonItem stopAllToolBarRendererButtonItem;
        private ToolBarRendererButtonItem clearFinishedToolBarRendererButtonItem;
        private ToolBarRendererButtonItem showLogsToolBarRendererButtonItem;

        private TradingPlatform.PresentationLayer.Plugins.NativeMenuItem stopSelectedTableMI;
        private TradingPlatform.PresentationLayer.Plugins.NativeMenuItem removeSelectedTableMI;
        private TradingPlatform.PresentationLayer.Plugins.NativeMenuItem stopAllTableMI;
        private TradingPlatform.PresentationLayer.Plugins.NativeMenuItem clearFinishedTableMI;

        /// <summary>
        /// Hands the toolbar to the base TablePlugin; OnLayoutUpdated gives it 30 pixels of height
        /// only while ShowToolBar is true.
        /// </summary>
        protected override ToolBarRenderer TopToolBar => this.toolBarRenderer;

        /// <summary>
        /// Fallback ratio for the grid; with 1 the main table and log rows get equal star weights
        /// of 100.
        /// </summary>
        private const double HKOEF_SPLITTER1_DEFAULT = 1;

        private INativeControl horizontalSplitter;

        /// <summary>
        /// Reads false while the log table or its layout is absent.
        /// </summary>
        private bool ShowLogsTable
        {
            get => this.logsTable?.Layout?.Visible ?? false;
            set
            {
                // Nothing happens without a log table layout or when the value is unchanged;
                // otherwise the table, the LOGS button's checked mark and the splitter are kept in
                // step before the layout is redone.
                if (this.logsTable?.Layout == null || this.logsTable.Layout.Visible == value)
                    return;

                this.logsTable.Layout.Visible = value;
                this.showLogsToolBarRendererButtonItem.Checked = value;
                this.horizontalSplitter.Layout.Visible = value;
                this.UpdateLayout();
            }
        }

        public static PluginInfo GetInfo() => new PluginInfo()
        {
            Name = "OrderPlacingStrategiesPanel",
            Title = loc.key("Order placing strategies"),
            Group = PluginGroup.Misc,
            ShortName = "Ops",
            SortIndex = 40,
            WindowParameters = new NativeWindowParameters(Panel)
            {
                BrowserUsageType = BrowserUsageType.Local
            },
			CustomProperties = new Dictionary<string, object>
            {
                {"ALLOW_MANUAL_CREATION", true}
            },
            AllowSaveSymbolAndAccountToTemplate = true
        };

        /// <summary>
        /// Three layout units wide and two high.
        /// </summary>
        public override System.Drawing.Size DefaultSize => new System.Drawing.Size(this.UnitSize.Width * 3, this.UnitSize.Height * 2);

        protected override TradingPlatform.PresentationLayer.Renderers.Table.TableItem AssociatedTableItem => new OrderPlacingStrategyTableItem();

        /// <summary>
        /// Clearing first keeps repeated calls from listing a strategy twice; each added row then
        /// gets its button cell made editable.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            this.table.ClearAll();
            foreach (var strategy in Core.Instance.OrderPlacingStrategies.Created)
            {
                var newRow = this.table.AddItem((TradingPlatform.PresentationLayer.Renderers.Table.TableItem)new OrderPlacingStrategyTableItem(strategy));
                InitializeRowEditingInfo(newRow);
            }
        }

        public override void Localize()
        {
            base.Localize();
            this.logsTable?.Localize();

            this.stopSelectedTableMI.Text = loc._("Cancel");
            this.removeSelectedTableMI.Text = loc._("Remove");
            this.stopAllTableMI.Text = loc._("Cancel all");
            this.clearFinishedTableMI.Text = loc._("Clear finished");

            this.stopAllToolBarRendererButtonItem.Text = loc._("CANCELL ALL");
            this.clearFinishedToolBarRendererButtonItem.Text = loc._("CLEAR FINISHED");
            this.showLogsToolBarRendererButtonItem.Text = loc._("LOGS");
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (this.table != null)
            {
                this.table.Layout.Margin = new NativeThickness(3, 0, 3, 0);
            }

            if (this.toolBarRenderer != null)
            {
                this.toolBarRenderer.Layout.Margin = new NativeThickness(3, this.NonClientMargin.Top, 3, 0);
                this.toolBarRenderer.Layout.VerticalAlignment = Top;
                this.toolBarRenderer.Layout.Height = this.ShowToolBar ? 30 : 0;
            }

            if (this.logsTable != null)
            {
                this.logsTable.Layout.Margin = new NativeThickness(3, 0, 3, 3);
            }
        }

        /// <summary>
        /// Only Running strategies count as active; a strategy that is Stopping does not.
        /// </summary>
        public override bool ContainsActiveAlgoLogic()
        {
            return Core.Instance.OrderPlacingStrategies.Created.Any(s => s.State == OrderPlacingStrategyState.Running);
        }

        /// <summary>
        /// Each item is enabled only when it would act on something: Cancel needs a selected
        /// Running strategy, Remove a selected one that is neither Running nor Stopping, and the
        /// two "all" items apply the same tests to every created strategy.
        /// </summary>
        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            this.stopSelectedTableMI.Enabled = this.GetSelectedStrategies().Any(s => s.State == OrderPlacingStrategyState.Running);
            this.removeSelectedTableMI.Enabled = this.GetSelectedStrategies().Any(s => s.State != OrderPlacingStrategyState.Running && s.State != OrderPlacingStrategyState.Stopping);
            this.stopAllTableMI.Enabled = Core.Instance.OrderPlacingStrategies.Created.Any(s => s.State == OrderPlacingStrategyState.Running);
            this.clearFinishedTableMI.Enabled = Core.Instance.OrderPlacingStrategies.Created.Any(s => s.State != OrderPlacingStrategyState.Running && s.State != OrderPlacingStrategyState.Stopping);
            base.ShowContextMenu(contextMenu);
        }

        /// <summary>
        /// Toolbar buttons are refreshed on the timer with the same tests the context menu uses;
        /// the null checks let the timer run before the buttons exist.
        /// </summary>
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            if (this.stopAllToolBarRendererButtonItem != null)
                this.stopAllToolBarRendererButtonItem.Enabled = Core.Instance.OrderPlacingStrategies.Created.Any(s => s.State == OrderPlacingStrategyState.Running);
            if (this.clearFinishedToolBarRendererButtonItem != null)
                this.clearFinishedToolBarRendererButtonItem.Enabled = Core.Instance.OrderPlacingStrategies.Created.Any(s => s.State != OrderPlacingStrategyState.Running && s.State != OrderPlacingStrategyState.Stopping);
        }

        /// <summary>
        /// Index 6 is the seventh cell and must match the index Table_AfterButtonItem checks, or
        /// presses on the button would be ignored.
        /// </summary>
        private void InitializeRowEditingInfo(TableRow r)
        {
            var cell = r.cells[6];
            cell.ReadOnly = false;
            cell.QuickTableEditingInfo = new TableEditingInfo()
            {
                ControlType = LightButton
            };
        }

        /// <summary>
        /// Appends one row for each log raised by the strategy in prevSelected.
        /// </summary>
        private void OrderPlacingStrategy_NewLog(LoggerEvent obj)
        {
            this.logsTable.AddItem(new OrderPlacingStrategyLogsTableItem(obj));
        }

        /// <summary>
        /// The Running strategies are copied to an array inside the task, so the loop walks a fixed
        /// list, and the caller returns without waiting for the cancellations.
        /// </summary>
        private void StopAll()
        {
            _ = Task.Factory.StartNew(() =>
              {
                  foreach (var strategy in Core.Instance.OrderPlacingStrategies.Created.Where(s => s.State == OrderPlacingStrategyState.Running).ToArray())
                      strategy.Cancel();
              });
        }

        /// <summary>
        /// As in StopAll, the filtered strategies are copied before the loop and removed off the
        /// calling thread.
        /// </summary>
        private void ClearFinished()
        {
            _ = Task.Factory.StartNew(() =>
            {
                // This filter skips strategies in the Running and Stopping states. Elsewhere, the
                // enabling checks treat "finished" as neither Running nor
                // Stopping.
                foreach (var strategy in Core.Instance.OrderPlacingStrategies.Created.Where(s => s.State != OrderPlacingStrategyState.Running && s.State != OrderPlacingStrategyState.Stopping).ToArray())
                    strategy.Remove();
            });
        }

        /// <summary>
        /// The selection is read and filtered on the calling thread before the task starts, so
        /// later selection changes do not alter the targets; an empty result starts no task.
        /// </summary>
        private void CanceSelected()
        {
            var selectedStrats = GetSelectedStrategies().Where(s => s.State == OrderPlacingStrategyState.Running).ToArray();
            if (selectedStrats.Any())
            {
                _ = Task.Factory.StartNew(() =>
                {
                    foreach (var strategy in selectedStrats)
                        strategy.Cancel();
                });
            }
        }

        /// <summary>
        /// Uses the same "neither Running nor Stopping" rule that enables the Remove menu item.
        /// </summary>
        private void RemoveSelected()
        {
            var selectedStrats = GetSelectedStrategies().Where(s => s.State != OrderPlacingStrategyState.Running && s.State != OrderPlacingStrategyState.Stopping).ToArray();
            if (selectedStrats.Any())
            {
                _ = Task.Factory.StartNew(() =>
                {
                    foreach (var strategy in selectedStrats)
                        strategy.Remove();
                });
            }
        }

        /// <summary>
        /// Yields an empty sequence when the table is null and skips selected rows whose data
        /// object is not a strategy; the result is lazy, so each enumeration reads the current
        /// selection again.
        /// </summary>
        private IEnumerable<OrderPlacingStrategy> GetSelectedStrategies() =>
            this.table?.SelectedItems.Select(i => i.DataObject as OrderPlacingStrategy).Where(s => s != null) ?? new OrderPlacingStrategy[0];

        /// <summary>
        /// Adds a row for a strategy created after Populate, with the same button cell setup.
        /// </summary>
        private void OrderPlacingStrategies_StrategyCreated(OrderPlacingStrategy obj)
        {
            var newRow = this.table.AddItem((TradingPlatform.PresentationLayer.Renderers.Table.TableItem)new OrderPlacingStrategyTableItem(obj));
            InitializeRowEditingInfo(newRow);
        }

        /// <summary>
        /// Finds the row by the string form of the strategy's GetHashCode.
        /// </summary>
        private void OrderPlacingStrategies_StrategyRemoved(OrderPlacingStrategy obj)
        {
            this.table.RemoveItem(obj.GetHashCode().ToString());
        }

        /// <summary>
        /// The log table is always cleared and the old subscription dropped first, so at most one
        /// strategy feeds logs at a time.
        /// </summary>
        private void Table_SelectionChanged(object sender, EventArgs e)
        {
            this.logsTable.ClearAll();
            if (this.prevSelected != null)
                this.prevSelected.NewLog -= this.OrderPlacingStrategy_NewLog;
            // Only the first selected row counts; its logs from default(DateTime) up to the
            // current UTC time are loaded, then NewLog is subscribed for later entries.
            if (this.table?.SelectedItems?.FirstOrDefault() is OrderPlacingStrategyTableItem item &&
                item.DataObject is OrderPlacingStrategy os)
            {
                foreach (var log in os.GetLogs(default, Core.Instance.TimeUtils.DateTimeUtcNow))
                    this.logsTable.AddItem(new OrderPlacingStrategyLogsTableItem(log));
                this.prevSelected = os;
                os.NewLog += this.OrderPlacingStrategy_NewLog;
            }
            else
            {
                this.prevSelected = null;
            }
        }

        /// <summary>
        /// Ignores buttons outside column 6, the cell InitializeRowEditingInfo turns into a light
        /// button; the row item decides what ProcessAction does.
        /// </summary>
        private void Table_AfterButtonItem(TradingPlatform.PresentationLayer.Renderers.Table.TableItem item, int index)
        {
            if (index != 6 || !(item is OrderPlacingStrategyTableItem os))
                return;

            os.ProcessAction();
        }

        /// <summary>
        /// Toolbar callback form of StopAll; the clicked item is not used.
        /// </summary>
        private void StopAll(TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererBaseItem obj)
        {
            this.StopAll();
        }

        /// <summary>
        /// Toolbar callback form of ClearFinished; the clicked item is not used.
        /// </summary>
        private void ClearFinished(TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererBaseItem obj)
        {
            this.ClearFinished();
        }

        /// <summary>
        /// Besides the base settings, saves the log visibility flag and vKoef, the main table
        /// height minus the splitter height divided by the log table height, with the divisor
        /// floored at 5. For example, a table 300 high, a splitter 5 high and logs 200 high give
        /// (300 - 5) / 200 = 1.475.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> ll = base.Settings;
                ll.Add(new SettingItemBoolean(nameof(ShowLogsTable), ShowLogsTable, 0) { VisibilityMode = VisibilityMode.Advanced });
                var vripK = this.table.Layout.Height - this.horizontalSplitter.Layout.Height;
                double deltaVP = (double)((decimal)vripK / (decimal)Math.Max(5, this.logsTable.Layout.Height));
                ll.Add(new SettingItemDouble("vKoef", deltaVP) { VisibilityMode = VisibilityMode.Advanced });
                return ll;
            }
            // Base settings apply first, then visibility, then the ratio; an exception while
            // rebuilding the grid is logged rather than thrown, so the earlier settings stay
            // applied.
            set
            {
                base.Settings = value;
                if (value.GetItemByName(nameof(ShowLogsTable)) is SettingItem vliiK)
                    ShowLogsTable = (bool)vliiK.Value;

                try
                {
                    if (value.GetItemByName("vKoef") is SettingItemDouble k)
                        this.ReinitializeGridStructure((double)k.Value);
                }
                catch (Exception exception) { Core.Instance.Loggers.Log(exception); }
            }
        }

        /// <summary>
        /// Builds four rows in one star column: two auto-sized rows and two star rows weighted h *
        /// hKoef and h, which carry the ratio the Settings getter measures. A NaN or default ratio
        /// falls back to 1. With vKoef 1.475 the weights are 147 (the int cast truncates 147.5) and
        /// 100.
        /// </summary>
        private void ReinitializeGridStructure(double hKoef = HKOEF_SPLITTER1_DEFAULT)
        {
            if (hKoef.IsNanOrDefault())
                hKoef = HKOEF_SPLITTER1_DEFAULT;
            int h = 100;

            NativeGridDefinition style = new NativeGridDefinition()
            {
                Rows = new List<NativeGridItemDefinitionDefinition>()
                {
                    new NativeGridItemDefinitionDefinition(Auto, 100),
                    new NativeGridItemDefinitionDefinition(Star, (int)(h * hKoef)),
                    new NativeGridItemDefinitionDefinition(Auto, 100),
                    new NativeGridItemDefinitionDefinition(Star, h),
                },
                Columns = new List<NativeGridItemDefinitionDefinition>()
                {
                    new NativeGridItemDefinitionDefinition(Star, 100),
                }
            };
            this.Window.ReinitializeGridStructure(style);
        }

        /// <summary>
        /// Context menu Cancel: cancels only the selected Running strategies.
        /// </summary>
        private void StopSelectedTableMI_Click(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem item)
        {
            this.CanceSelected();
        }

        /// <summary>
        /// Context menu Remove: removes only selected strategies that are neither Running nor
        /// Stopping.
        /// </summary>
        private void RemoveSelectedTableMI_Click(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem item)
        {
            this.RemoveSelected();
        }

        /// <summary>
        /// Context menu "Cancel all" shares the toolbar's StopAll path.
        /// </summary>
        private void StopAllTableMI_Click(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem item)
        {
            this.StopAll();
        }

        /// <summary>
        /// Context menu "Clear finished" shares the toolbar's ClearFinished path.
        /// </summary>
        private void ClearFinishedTableMI_Click(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem item)
        {
            this.ClearFinished();
        }

        /// <summary>
        /// Flips the log table; the setter does nothing when the log table has no layout.
        /// </summary>
        private void ShowLogsToolBarRendererButtonItem_Click(TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererBaseItem btn)
        {
            this.ShowLogsTable = !this.ShowLogsTable;
        }
    }
}
