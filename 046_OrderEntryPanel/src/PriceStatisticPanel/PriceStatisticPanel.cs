/*
 * Shows a per-price-level statistics table for one symbol over a chosen time range, built from the
 * platform's volume analysis profile calculation. The symbol picker, the date range picker, drag
 * and drop, symbol mapping and settings changes all lead to PopulateTable. PopulateTable stops and
 * disposes any running calculation task, then starts a new one for the current symbol, range and
 * filtered volume. While that task runs, item updates add or refresh rows and progress events
 * rewrite the empty-table message. When the task finishes, the whole table is rebuilt from the
 * task's price level results.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Plugins.PluginParameters;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Table;
// (the namespace Plugins.Configuration holds nothing this panel uses)

namespace PriceStatisticPanel
{
    /// <summary>
    /// A table panel whose rows are price levels; it takes part in symbol mapping and in linking,
    /// and its toolbar sits above the table.
    /// </summary>
    public class PriceStatisticPanel : TablePlugin, ISymbolsMappingDependency, ILinkable
    {
        private ToolBarRenderer toolBarRenderer;
        private ToolBarRendererSymbolItem symbolToolbarItem;
        private ToolBarRendererButtonItem rangeToolbarItem;

        private NativeMenuItem symbolLookupMenuItem;
        private NativeMenuItem rolloverMenuItem;

        /// <summary>
        /// The time window sent to the profile calculation; Initialize sets it to one hour, and it
        /// is replaced by the settings setter or the date picker callback.
        /// </summary>
        private DateTimeRange Range;
        /// <summary>
        /// The minimum trade size passed to the calculation as FilteredVolume; the settings item
        /// keeps it at zero or above.
        /// </summary>
        private double FilteredVolume;

        /// <summary>
        /// The calculation whose events feed the table; only PopulateTable and Dispose replace it,
        /// and a replaced task is always aborted and disposed first.
        /// </summary>
        private IVolumeAnalysisCalculationTask currentCalculationTask;

        /// <summary>
        /// A cached copy of the application's AbbreviateVolumes setting, read by the totals
        /// formatter.
        /// </summary>
        private bool abbreviativeVolumes;
        protected override ToolBarRenderer TopToolBar => this.toolBarRenderer;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = nameof(PriceStatisticPanel),
                ShortName = "PrS",
                Title = loc.key("Price statistic"),
                Group = PluginGroup.Analytics,
                SortIndex = 30,
                HelpURL = "https://help.example/analytics-panels/price-statistic",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    BrowserUsageType = BrowserUsageType.Standard | BrowserUsageType.ScriptWindow,
                    AllowDrop = true
                },
                CustomProperties = new Dictionary<string, object>()
                {
                    { "ALLOW_MANUAL_CREATION", true },
                }
            };
        }

        /// <summary>
        /// One unit wide and two units tall; for example, a 100x50 unit gives a 100x100 panel.
        /// </summary>
        public override Size DefaultSize => new Size(this.UnitSize.Width, this.UnitSize.Height * 2);

        /// <summary>
        /// The symbol is stored in the toolbar symbol item, so the getter returns null until
        /// InitializeToolbar has run, while the setter needs the item to exist.
        /// </summary>
        public override Symbol CurrentSymbol
        {
            get
            {
                return this.symbolToolbarItem?.CurrentSymbol;
            }
            set
            {
                this.symbolToolbarItem.CurrentSymbol = value;
            }
        }

        protected override TableItem AssociatedTableItem => new PriceStatisticTableItem();

        /// <summary>
        /// Adds the range selector and the filtered volume field to the base settings, using the
        /// same names that the setter looks for.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                settings.Add(new SettingItemRangeSelector("Range", this.Range, 0)
                {
                    VisibilityMode = VisibilityMode.OnlyLinear
                });

                // The step follows how quantities are displayed for the symbol type: lot step when
                // lots are shown, otherwise notional value step; with no symbol it falls back to
                // 1.
                static double GetSymbolStep(Symbol symbol)
                {
                    return symbol == null ? 1D :
                        Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType) ? symbol.LotStep : symbol.NotionalValueStep;
                }

                settings.Add(new SettingItemDouble(nameof(this.FilteredVolume), this.FilteredVolume, -10)
                {
                    Text = loc._("Filtered volume"),
                    Increment = GetSymbolStep(this.CurrentSymbol),
                    DecimalPlaces = CoreMath.GetValuePrecision((decimal)GetSymbolStep(this.CurrentSymbol)),
                    Minimum = 0,
                    ValueChangingBehavior = SettingItemValueChangingBehavior.Interval /// this setting stands for minimum trade value (in money), changing it with nearests numbers is pointless, as well as changing with sequence.
                });

                return settings;
            }
            // The base settings are applied first, and then this panel's own entries are picked
            // out by name.
            set
            {
                base.Settings = value;
                var settings = new SettingsHolder(value);
                bool needUpdate = false;

                if (settings.TryGetValue(nameof(this.FilteredVolume), out var filteredVolumeSettingItem))
                {
                    needUpdate = true;
                    // The stored value is cast straight to double, so the entry must hold a
                    // double.
                    this.FilteredVolume = (double) filteredVolumeSettingItem.Value;
                }

                if (settings.TryGetValue("Range", out var rangeSettingItem))
                {
                    // A Range entry that is not a DateTimeRange is ignored, and the current range
                    // is kept.
                    if (rangeSettingItem.Value is DateTimeRange range)
                        this.Range = range;
                }

                // Only a FilteredVolume entry sets needUpdate, and the table is rebuilt only once
                // the panel has reached the Populated state, so settings applied during restore do
                // not start a calculation early.
                if (needUpdate && this.PluginState >= PluginState.Populated)
                    this.PopulateTable();
            }
        }

        /// <summary>
        /// The order matters here: Range must exist and the toolbar must be built before
        /// UpdateRangeButtonText reads them, and the table must exist before the context menu is
        /// attached.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            this.Range = new DateTimeRange();
            this.Range.SetRange(Period.HOUR1);

            // we allow data export from this plugin
            this.AllowDataExport = true;
            // allow alerts
            this.AlertsAllowed = true;

            // Sorts descending by column 4, which RenameColumnsByInstrument labels Volume or
            // Ticks, so the busiest price levels come first.
            this.table.Asc = false;
            this.table.SortIndex = 4;

            this.table.ShowTotal = true;
            this.table.AutoSort = true;
            this.table.UpdateForceUpdateColumns();
            // Totals for the quantity columns are formatted through the current symbol; see
            // Table_TableFormatTotal.
            this.table.TableFormatTotal += Table_TableFormatTotal;

            this.CustomPluginTitle = new SymbolInPluginTitle(this);
            this.table.NoDataGlyph = "\xe903";

            this.InitializeContextMenu();
            this.InitializeToolbar();

            this.UpdateRangeButtonText();

            this.RegisterService<SymbolsMappingPluginService>();
            this.RegisterService<LinkingPluginService>();
        }

        /// <summary>
        /// If no symbol is set, the first symbol known to Core is chosen; with no symbols at all it
        /// stays null, and PopulateTable returns without starting a task.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            this.table.ClearAll();
            if (this.CurrentSymbol == null)
                this.symbolToolbarItem.CurrentSymbol = Core.Instance.Symbols.FirstOrDefault();

            this.PopulateTable();
            this.UpdateRangeButtonText();
        }

        private void InitializeToolbar()
        {
            // The toolbar is drawn in the panel window, and OnLayoutUpdated gives it a fixed
            // height of 30.
            this.toolBarRenderer = new ToolBarRenderer(this.Window);
            this.toolBarRenderer.Initialize();
            this.toolBarRenderer.Padding = new NativeThickness(5, 5, 0, 0);

            this.toolBarRenderer.AddItem(
                this.symbolToolbarItem = new ToolBarRendererSymbolItem
                {
                    Padding = 5,
                    AddHistoricaSymbols = true,
                    Filtration = new SymbolLookupViewControllerFiltration()
                    {
                        FiltrationType = SymbolLookupViewControllerFiltrationType.Include,
                        SymbolTypelist = new List<SymbolType>() { SymbolType.Synthetic }
                    },
                });

            this.toolBarRenderer.AddItem(
                this.rangeToolbarItem = new ToolBarRendererButtonItem()
                {
                    Width = 95,
                    Height = 20,
                    TextCorrectionY = -2,
                    Padding = 5,
                    ContentType = ToolBarRendererButtonItemContentType.TextAndArrow,
                    FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor)
                });

            // A symbol change republishes the link and repopulates; a click on the range button
            // opens the date picker.
            this.symbolToolbarItem.ValueChanged += this.SymbolToolbarItem_ValueChanged;
            this.symbolToolbarItem.OnDoDragDrop += this.SymbolController_OnDoDragDrop;
            this.rangeToolbarItem.OnMouseClick += this.RangeToolbarItem_ValueChanged;
        }

        /// <summary>
        /// Without a table there is nowhere to attach menu items, so both menu item fields stay
        /// null in that case.
        /// </summary>
        private void InitializeContextMenu()
        {
            if (this.table == null)
                return;

            this.symbolLookupMenuItem = new NativeMenuItem
            {
                Action = e =>
                {
                    this.symbolToolbarItem?.ShowLookup();
                }
            };

            this.table.ContextMenuItems.Add(this.symbolLookupMenuItem);

            // The rollover submenu is built each time it opens, from the contracts Core returns
            // for the current symbol; a null list means no submenu items.
            this.rolloverMenuItem = new NativeMenuItem
            {
                ItemsInitizalizationFunc = () =>
                {
                    var symbolsForRollover = Core.Instance.GetSymbolsForRollover(this.CurrentSymbol);
                    if (symbolsForRollover == null)
                        return null;

                    return symbolsForRollover.Select(contract =>
                    {
                        return new NativeMenuItem
                        {
                            Text = $"{contract.Name} ({contract.ExpirationDate:d})",
                            Enabled = !Symbol.Equals(contract, this.CurrentSymbol),
                            Action = _ =>
                            {
                                // Rolls the panel over by mapping the current symbol to the chosen
                                // contract; the call cannot be cancelled.
                                this.Rollover(new RolloverParameters()
                                {
                                    SymbolsMap = new Dictionary<Symbol, Symbol>()
                                    {
                                        [this.CurrentSymbol] = contract
                                    }
                                }, System.Threading.CancellationToken.None);
                            }
                        };
                    }).ToList();
                },
            };

            this.table.ContextMenuItems.Add(this.rolloverMenuItem);
        }

        /// <summary>
        /// Every path that rebuilds the panel's data comes through here, so it must leave at most
        /// one live task attached.
        /// </summary>
        private void PopulateTable()
        {
            this.table.ClearAll();

            // Handlers are detached before the old task is aborted, so its late events cannot add
            // stale rows to the cleared table.
            if (this.currentCalculationTask != null)
            {
                this.currentCalculationTask.Result.ItemUpdated -= this.VolumeAnalysisDataItemUpdated;
                this.currentCalculationTask.Progress.StateChanged -= this.VolumeAnalysisTaskStateChanged;
                this.currentCalculationTask.Progress.ProgressChanged -= this.VolumeAnalysisTaskProgressChanged;
                this.currentCalculationTask.Progress.AbortLoading();
                this.currentCalculationTask.Dispose();

                this.currentCalculationTask = null;
            }

            // A symbol that is not in the Fine state gets no calculation, and the table stays
            // empty.
            if (this.CurrentSymbol == null || this.CurrentSymbol.State != BusinessObjectState.Fine)
                return;

            // Price levels are requested so that the finished handler can rebuild rows from
            // Result.PriceLevels.
            this.currentCalculationTask = Core.Instance.VolumeAnalysis.CalculateProfile(new()
            {
                Symbol = this.CurrentSymbol,
                From = this.Range.From,
                To = this.Range.To.AddTicks(-1),
                FilteredVolume = this.FilteredVolume,
                DeltaCalculationType = this.CurrentSymbol.GetDeltaCalculationTypeForVolumeAnalysis(),
                CalculatePriceLevels = true
            });

            // Shows the loading message at once, before any progress event arrives.
            this.UpdateTableDataMessage();

            this.currentCalculationTask.Progress.StateChanged += this.VolumeAnalysisTaskStateChanged;
            this.currentCalculationTask.Progress.ProgressChanged += this.VolumeAnalysisTaskProgressChanged;
            this.currentCalculationTask.Result.ItemUpdated += this.VolumeAnalysisDataItemUpdated;
        }

        /// <summary>
        /// Publishes first so linked panels follow the new symbol, then rebuilds the table;
        /// Localize renames the columns for the new symbol's volume type and refreshes the message.
        /// </summary>
        private void SymbolToolbarItem_ValueChanged()
        {
            // Linking publish
            this.PublishLinking(LinkingScope.Symbol, this.CurrentSymbol);

            this.PopulateTable();
            this.Localize();
        }

        private void RangeToolbarItem_ValueChanged(ToolBarRendererBaseItem item)
        {
            // Converts the button's top-left corner to screen coordinates so the picker opens next
            // to it, shifted 8 px left and 9 px down.
            var point = this.rangeToolbarItem.parentToolbar.PointToScreen(this.rangeToolbarItem.ClientRectangle.X, this.rangeToolbarItem.ClientRectangle.Y);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "DateRangePickerPlugin",
                Parameters = new PluginParameters()
                    .Add("POSITION", new Point(point.X - 8, point.Y + 9))
                    .Add("PARAMETER", new DatePickerParams
                    {
                        Callback = arg => {
                            // The picked range replaces Range, the calculation restarts, and the
                            // button label is updated to match.
                            this.Range = arg.RangeSelector;
                            this.PopulateTable();

                            this.UpdateRangeButtonText();
                        },
                        Format = DatePickerPluginFormat.Range,
                        RangeSelector = this.Range,
                        Ranges = new Dictionary<string, DateTimeRange>
                        {
                            ["15 Minutes"] = new DateTimeRange(Period.MIN15),
                            ["30 Minutes"] = new DateTimeRange(Period.MIN30),
                            ["1 Hour"] = new DateTimeRange(Period.HOUR1),
                            ["3 Hours"] = new DateTimeRange(Period.HOUR3),
                            ["6 Hours"] = new DateTimeRange(Period.HOUR6),
                            ["12 Hours"] = new DateTimeRange(Period.HOUR12),
                            ["Today"] = new DateTimeRange(Period.DAY1),
                            ["This Week"] = new DateTimeRange(Period.WEEK1),
                            ["This Month"] = new DateTimeRange(Period.MONTH1),
                        }
                    })
            });
        }

        /// <summary>
        /// Incremental updates while the task runs: a price level that already has a row is
        /// refreshed in place, matched by UniqueId, and a new level gets a new row.
        /// </summary>
        private void VolumeAnalysisDataItemUpdated(object sender, VolumeAnalysisDataEventArgs e)
        {
            if (e.Item == null || this.table == null)
                return;

            var info = new PriceStatisticInfo(e.Price, e.Item);

            var tableRow = this.table.FindRow(info.UniqueId);
            if (tableRow != null)
            {
                tableRow.item.OnUpdate();
                return;
            }

            this.table.AddItem(new PriceStatisticTableItem(info, this.CurrentSymbol));
        }

        private void VolumeAnalysisTaskProgressChanged(object sender, VolumeAnalysisTaskEventArgs e)
        {
            this.UpdateTableDataMessage();
        }

        private void VolumeAnalysisTaskStateChanged(object sender, VolumeAnalysisTaskEventArgs e)
        {
            // Only the Finished state matters here; progress and partial results are handled by
            // the other handlers.
            if (e.CalculationState != VolumeAnalysisCalculationState.Finished)
                return;

            // The group state is saved before the clear and restored by Regroup, and drawing is
            // suspended so the full rebuild is drawn only once.
            this.table.SaveGroupsState();
            this.table.SuspendDrawing = true;

            this.table.ClearAll();

            // Rebuilds every row from the final price level dictionary, replacing any rows added
            // incrementally.
            foreach (var rawInfo in this.currentCalculationTask.Result.PriceLevels)
                this.table.AddItem(new PriceStatisticTableItem(new (rawInfo.Key, rawInfo.Value), this.CurrentSymbol));

            this.table.Regroup();
            this.table.SuspendDrawing = false;
            // Resorts after drawing is turned back on, so the rebuilt rows follow the sort set in
            // Initialize.
            this.table.Resort();

            this.UpdateTableDataMessage();
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (this.table != null)
            {
                // The 30 px offset matches the toolbar height set below, so the table starts under
                // the toolbar only when the toolbar is shown.
                int additionalTopmargin = this.ShowToolBar ? 30 : 0;
                this.table.Layout.Margin = this.NonClientMargin.AddTop(additionalTopmargin);
            }

            if (this.toolBarRenderer != null)
            {
                this.toolBarRenderer.Layout.Margin = this.NonClientMargin;
                this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.toolBarRenderer.Layout.Height = 30;
            }
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // Rollover is shown only when a symbol is set and allows rollover; a null symbol gives
            // false.
            this.rolloverMenuItem.Visible = this.CurrentSymbol?.IsAllowedForRollover() == true;

            base.ShowContextMenu(contextMenu);
        }

        public override void UpdateSettings()
        {
            base.UpdateSettings();

            // The stored setting is cast to bool, so it must hold a bool.
            this.abbreviativeVolumes = (bool) Application.Instance.Settings.GetSettingValue("AbbreviateVolumes");

            this.UpdateRangeButtonText();
        }

        public override void Localize()
        {
            base.Localize();

            // Refreshes the message and the menu texts in the current language, then renames the
            // columns for the current symbol.
            this.UpdateTableDataMessage();

            this.symbolLookupMenuItem.Text = loc._("Symbol lookup");
            this.rolloverMenuItem.Text = loc._("Rollover");

            this.RenameColumnsByInstrument();
        }

        /// <summary>
        /// Aborts and releases the running calculation, then detaches the symbol item handlers,
        /// before the base class disposes the panel.
        /// </summary>
        public override void Dispose()
        {
            if (this.currentCalculationTask != null)
            {
                this.currentCalculationTask.Progress?.AbortLoading();
                this.currentCalculationTask.Dispose();
                this.currentCalculationTask = null;
            }

            if (this.symbolToolbarItem != null)
            {
                this.symbolToolbarItem.ValueChanged -= this.SymbolToolbarItem_ValueChanged;
                this.symbolToolbarItem.OnDoDragDrop -= this.SymbolController_OnDoDragDrop;
            }

            base.Dispose();
        }

        private string Table_TableFormatTotal(double value, int column, TableGroupRow groupRow)
        {
            // Only the listed column indices get quantity formatting, using the abbreviation flag;
            // other columns, or a null symbol, return null.
            if (column == 4 || column == 5 || column == 7 || column == 9 ||
                column == 11 || column == 12 || column == 13 || column == 14 || column == 16 || column == 18 || column == 20)
                return this.CurrentSymbol?.FormatQuantity(value, true, this.abbreviativeVolumes);

            return null;
        }

        /// <summary>
        /// While a task is unfinished the message reads, for example, "Loading data for X... 40%",
        /// and the percent is left out while progress is 0. After that, the message says either
        /// that no symbol is selected or that there is no data; when rows exist it stays empty.
        /// </summary>
        private void UpdateTableDataMessage()
        {
            this.table.NoDataMessage = string.Empty;

            if (this.currentCalculationTask != null && this.currentCalculationTask.Progress.State != VolumeAnalysisCalculationState.Finished)
            {
                this.table.NoDataMessage = $"{loc._("Loading data for")} {this.CurrentSymbol?.Name}...";
                if (this.currentCalculationTask.Progress.ProgressPercent > 0)
                    this.table.NoDataMessage += $" {this.currentCalculationTask.Progress.ProgressPercent}%";
                return;
            }

            if (this.CurrentSymbol == null)
                this.table.NoDataMessage = loc._("No symbol selected");
            else if (this.table.RealRowsCount == 0)
                this.table.NoDataMessage = $"{loc._("No data for")} {this.CurrentSymbol.Name}";
        }

        /// <summary>
        /// Both ends are shown in the selected time zone; any exception is swallowed, so a failure
        /// leaves the previous button text in place.
        /// </summary>
        private void UpdateRangeButtonText()
        {
            try
            {
                var from = this.Range.From.ToSelectedTimeZone();
                var to = this.Range.To.ToSelectedTimeZone();

                this.rangeToolbarItem.Text = Core.Instance.TimeUtils.GetFormatedDateShortTime(from) + " - " + Core.Instance.TimeUtils.GetFormatedDateShortTime(to);
                // Marks the toolbar background for redraw so the new text appears.
                this.toolBarRenderer.BGisDirty();
            }
            catch
            {
            }
        }

        private void RenameColumnsByInstrument()
        {
            // Columns 4 to 10 are labelled by the symbol's volume type: volume terms for Volume or
            // no symbol, and tick terms otherwise.
            if (this.CurrentSymbol == null || this.CurrentSymbol.VolumeType == SymbolVolumeType.Volume)
            {
                this.table.columns[4].HeaderText = loc._("Volume");
                this.table.columns[5].HeaderText = loc._("Buy volume");
                this.table.columns[6].HeaderText = loc._("Buy volume, %");
                this.table.columns[7].HeaderText = loc._("Sell volume");
                this.table.columns[8].HeaderText = loc._("Sell volume, %");
                this.table.columns[9].HeaderText = loc._("Delta");
                this.table.columns[10].HeaderText = loc._("Delta, %");
            }
            else
            {
                this.table.columns[4].HeaderText = loc._("Ticks");
                this.table.columns[5].HeaderText = loc._("Up ticks");
                this.table.columns[6].HeaderText = loc._("Up ticks, %");
                this.table.columns[7].HeaderText = loc._("Down ticks");
                this.table.columns[8].HeaderText = loc._("Down ticks, %");
                this.table.columns[9].HeaderText = loc._("Delta ticks");
                this.table.columns[10].HeaderText = loc._("Delta ticks, %");
            }

            this.table?.UpdateHeaderContextMenu();
        }

        /// <summary>
        /// Takes the symbol of the first dropped object that exposes a non-null current symbol and
        /// ignores the rest.
        /// </summary>
        public override void OnDragDrop(NativeDragEventArgs ev)
        {
            if (!(ev.Data is object[] objects))
                return;

            foreach (var obj in objects)
            {
                if (obj is ICurrentSymbol currentSymbol && currentSymbol.CurrentSymbol != null)
                {
                    this.CurrentSymbol = currentSymbol.CurrentSymbol;
                    return;
                }
            }
        }

        /// <summary>
        /// Dragging from the symbol item starts a drag from this panel with the same objects.
        /// </summary>
        protected virtual void SymbolController_OnDoDragDrop(object[] obj)
        {
            this.DoDragDrop(obj);
        }

        protected override List<Type> DragDropSupportedTypes
        {
            get
            {
                var list = base.DragDropSupportedTypes;
                // Declares ICurrentSymbol as a drop type, which is what OnDragDrop reads.
                list.Add(typeof(ICurrentSymbol));
                return list;
            }
        }


        /// <summary>
        /// Left empty, so dragging rows out of the table starts no drag.
        /// </summary>
        protected override void Table_OnDoDragDrop(object[] obj)
        {
        }

        /// <summary>
        /// Any mapping change repopulates the whole panel, whatever symbols are passed.
        /// </summary>
        public void UpdateSymbols(params Symbol[] symbols)
        {
            this.Populate();
        }

        public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;

        #region Linking

        /// <summary>
        /// The subscription is forwarded to the linking service registered in Initialize, so it is
        /// available only after that service exists.
        /// </summary>
        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => this.GetService<LinkingPluginService>().LinkingStateChanged += value;
            remove => this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
        }

        #endregion
    }
}
