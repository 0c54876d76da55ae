using MarketHeatMapPanel.Renderers;
using MarketHeatMapPanel.Renderers.CellRenderer;
using MarketHeatMapPanel.Renderers.Common;
using MarketHeatMapPanel.Renderers.TreeMarRenderer;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace MarketHeatMapPanel
{
    /// <summary>
    /// Also implements ILinkable so that a clicked tile can publish its symbol to linked panels
    /// through the linking service.
    /// </summary>
    public sealed class MaketHeatMapPanel : Plugin, ILinkable
    {
        /// <summary>
        /// Serves both as the notification key passed to the loading notifier and as the filter in
        /// LoadingNotifier_OnNotify, so the two uses must stay identical.
        /// </summary>
        private const string LOADING_HISTORY = "LOADING HISTORY";
        /// <summary>
        /// Number of async timer ticks between view refreshes; with 4 the renderers refresh on
        /// ticks 1, 5, 9 and so on.
        /// </summary>
        private const int TICK_TO_REFRESH = 4;

        /// <summary>
        /// Counts down from TICK_TO_REFRESH to zero, and the view refreshes when it reaches zero;
        /// see OnAsyncTimer.
        /// </summary>
        private int tickCounter;

        /// <summary>
        /// Backing fields for the mode properties. Only the property setters below keep the
        /// toolbar, the containers and the renderers in step, so assign through them rather than
        /// directly.
        /// </summary>
        private MarketHeatMapSource source;
        private MarketHeatMapView view;
        private MarketHeatMapDataType dataMode;
        private DateTime selectedHistoryDate;

        private ToolBarRenderer toolBarRenderer;
        private ToolbarRendererComboBoxItem viewModeComboBoxItem, sourceTypeComboBoxItem, dataModeComboBoxItem;
        private ToolBarRendererSymbolLookupButtonItem symbolLookupButton;
        private ToolBarRendererButtonItem instrumentListToolbarItem, clearAllButton,
            prevHistoryDateButton, selectHistoryDateButton, afterHistoryDateButton;
        private ToolBarRendererLabelItem loadingLabelRendererItem;

        private MarketHeatMapCellStackPanelRenderer heatMapStackPanelRenderer;
        private TreeMapRenderer treeMapRenderer;
        private HeatMapViewRenderersGroup viewRenderersGroup;

        /// <summary>
        /// Maps Symbol.GetReallyUniqueID() to that symbol's container, so adding the same symbol
        /// twice is ignored. The same containers are also registered in viewRenderersGroup, and the
        /// add and remove paths keep both in step.
        /// </summary>
        private Dictionary<string, DataContainer> dataCollection;
        private SymbolListContextMenuManager symbolListContextMenuManager;

        /// <summary>
        /// Token source for history loads. AbortLoading cancels it and swaps in a new one, so
        /// queued jobs read the field when they run rather than when they are queued.
        /// </summary>
        private CancellationTokenSource globalCts;
        /// <summary>
        /// Queue of loading actions started in Initialize and stopped in Dispose; every history
        /// reload goes through it.
        /// </summary>
        private ActionBufferedProcessor loadingProcessor;
        private LoadingNotifier loadingNotifier;

        private NativeMenuItem addSymbolsMenuItem, removeSelectedMenuItem, clearAllMenuItem,
            cellViewModeMenuItem, treemapViewModeMenuItem, viewModeMenuItem,
            changeCompareModeMenuItem, volumeCompareModeMenuItem, compareModeMenuItem;

        /// <summary>
        /// Registration metadata for the platform: internal name, localized title, folder used for
        /// localization, short name, settings support, WebView2 window parameters and a custom
        /// property that allows the panel to be created manually.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "MarketHeatMapPanel",
                Title = "Market heat map".key(),
                Group = PluginGroup.Other,
                FolderName = "MarketHeatMapPanel",
                ShortName = "MH",
                SortIndex = 10,
                AllowSettings = true,
                HelpURL = "https://help.example/miscellaneous-panels/market-heat-map",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    BrowserUsageType = BrowserUsageType.Webview2
                },
                CustomProperties = new Dictionary<string, object>
                {
                    { "ALLOW_MANUAL_CREATION", true },
                },
            };
        }

        /// <summary>
        /// Compare mode (by change or by volume) applied to every container.
        /// </summary>
        internal MarketHeatMapSource Source
        {
            get => this.source;
            private set
            {
                this.source = value;
                // The combo box is reassigned only when its current selection differs, which
                // avoids reselecting the same item when the change came from that combo box's own
                // ValueChanged handler. BGisDirty asks the toolbar to redraw.
                if (this.sourceTypeComboBoxItem?.SelectedItem == null ||
                    !this.sourceTypeComboBoxItem.SelectedItem.Value.Equals((int)value))
                {
                    this.sourceTypeComboBoxItem.SelectedItem = MarketHeatMapUtils.GetLocalizedHeatmapSourceTypes()
                        .FirstOrDefault(c => c.Value.Equals((int)value));
                    this.toolBarRenderer.BGisDirty();
                }

                // The new source is copied to each existing container; containers added later take
                // it from this.source in AddSymbolToHeatMap.
                foreach (KeyValuePair<string, DataContainer> kv in this.dataCollection)
                    kv.Value.Source = value;

                this.viewRenderersGroup.Refresh();
            }
        }

        /// <summary>
        /// Switches between the cell and treemap renderers, syncing the toolbar combo box the same
        /// way as Source.
        /// </summary>
        internal MarketHeatMapView View
        {
            get => this.view;
            private set
            {
                this.view = value;
                if (this.viewModeComboBoxItem?.SelectedItem == null ||
                    !this.viewModeComboBoxItem.SelectedItem.Value.Equals((int)value))
                {
                    this.viewModeComboBoxItem.SelectedItem = MarketHeatMapUtils.GetLocalizedHeatmapViewModes()
                        .FirstOrDefault(c => c.Value.Equals((int)value));
                    this.toolBarRenderer.BGisDirty();
                }

                this.viewRenderersGroup.ViewMode = value;
                // Marshals a layout pass onto the window so the newly active renderer gets its
                // bounds.
                this.Window.Invoke(this.OnLayoutUpdated);
            }
        }

        /// <summary>
        /// Switches every container between realtime and historical data and rewires symbol
        /// subscriptions to match.
        /// </summary>
        internal MarketHeatMapDataType DataMode
        {
            get => this.dataMode;
            private set
            {
                if (this.dataModeComboBoxItem?.SelectedItem == null ||
                    !this.dataModeComboBoxItem.SelectedItem.Value.Equals((int)value))
                {
                    this.dataModeComboBoxItem.SelectedItem = MarketHeatMapUtils.GetLocalizedHeatmapDataModes()
                        .FirstOrDefault(c => c.Value.Equals((int)value));
                    this.toolBarRenderer.BGisDirty();
                }

                // The three date navigation buttons are shown only in historical mode.
                var isHistory = value == MarketHeatMapDataType.Historical;

                this.prevHistoryDateButton.Visible = isHistory;
                this.selectHistoryDateButton.Visible = isHistory;
                this.afterHistoryDateButton.Visible = isHistory;

                // The combo box sync and button visibility above run even when the mode is
                // unchanged, so a repeated assignment still fixes the toolbar state. Only the data
                // work below is skipped.
                if (this.dataMode == value)
                    return;

                this.dataMode = value;

                foreach (var item in this.dataCollection.Values)
                {
                    item.DataType = value;

                    // Unsubscribing first on every container means switching to realtime never
                    // leaves a symbol with two subscriptions, and switching to historical leaves
                    // none.
                    this.UnsubscribeSymbol(item.Symbol);
                    if (!isHistory)
                        this.SubscribeSymbol(item.Symbol);
                }

                // Entering historical mode forces a reload of every current container for
                // SelectedHistoryDate.
                if (isHistory)
                    this.ReloadHistory(true);

                this.viewRenderersGroup.Refresh();
            }
        }

        /// <summary>
        /// Day used for historical loads. The setter only stores the value and updates the date
        /// button's text; callers decide whether to reload.
        /// </summary>
        internal DateTime SelectedHistoryDate
        {
            get => this.selectedHistoryDate;
            private set
            {
                this.selectedHistoryDate = value;
                this.selectHistoryDateButton.Text = value.Date.ToShortDateString();
            }
        }

        protected override ToolBarRenderer TopToolBar => this.toolBarRenderer;

        /// <summary>
        /// Default window size is two unit sizes in each direction.
        /// </summary>
        public override Size DefaultSize => new Size(this.UnitSize.Width * 2, this.UnitSize.Height * 2);

        /// <summary>
        /// Builds the whole panel. InitializeToolbar has to run before the renderer group is set
        /// up, because it creates both renderers that are registered here. The dictionary has to
        /// exist before the mode setters run, because Source iterates it and DataMode walks its
        /// values.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            this.symbolListContextMenuManager = new SymbolListContextMenuManager();
            this.symbolListContextMenuManager.OnAppendToWatchlistClick += this.SymbolListContextMenuManager_OnAppendToWatchlistClick;
            this.symbolListContextMenuManager.OnReplaceToWatchlistClick += this.SymbolListContextMenuManager_OnReplaceToWatchlistClick;

            // Creates the toolbar items and both view renderers and wires the toolbar events.
            this.InitializeToolbar();

            // The group owns the two renderers and shows the one matching ViewMode; selection,
            // context menu and element clicks are routed through it.
            this.viewRenderersGroup = new HeatMapViewRenderersGroup();
            this.viewRenderersGroup.RegisterViewRenderer(this.heatMapStackPanelRenderer, MarketHeatMapView.Cells);
            this.viewRenderersGroup.RegisterViewRenderer(this.treeMapRenderer, MarketHeatMapView.Treemap);
            this.viewRenderersGroup.Initialize();

            this.addSymbolsMenuItem = new NativeMenuItem()
            {
                Action = n => { this.symbolLookupButton.ShowSymbolLookup(); },
            };

            this.removeSelectedMenuItem = new NativeMenuItem()
            {
                Action = n => { this.RemoveSelected(this.viewRenderersGroup.SelectedItems.ToArray()); },
            };

            this.clearAllMenuItem = new NativeMenuItem()
            {
                Action = n => { this.ClearAll(); },
            };

            this.cellViewModeMenuItem = new NativeMenuItem()
            {
                Action = n => { this.View = MarketHeatMapView.Cells; },
            };

            this.treemapViewModeMenuItem = new NativeMenuItem()
            {
                Action = n => { this.View = MarketHeatMapView.Treemap; },
            };

            this.viewModeMenuItem = new NativeMenuItem()
            {
                Items = new List<NativeMenuItem>
                {
                    this.cellViewModeMenuItem,
                    this.treemapViewModeMenuItem,
                },
            };

            this.changeCompareModeMenuItem = new NativeMenuItem()
            {
                Action = n => { this.Source = MarketHeatMapSource.Change; },
            };

            this.volumeCompareModeMenuItem = new NativeMenuItem()
            {
                Action = n => { this.Source = MarketHeatMapSource.Volume; },
            };

            this.compareModeMenuItem = new NativeMenuItem()
            {
                Items = new List<NativeMenuItem>
            {
                this.changeCompareModeMenuItem,
                this.volumeCompareModeMenuItem,
            },
            };

            this.viewRenderersGroup.ContextMenuItems.Add(this.addSymbolsMenuItem);
            this.viewRenderersGroup.ContextMenuItems.Add(this.removeSelectedMenuItem);
            this.viewRenderersGroup.ContextMenuItems.Add(this.clearAllMenuItem);
            this.viewRenderersGroup.ContextMenuItems.Add(new NativeMenuSeparator());
            this.viewRenderersGroup.ContextMenuItems.Add(this.viewModeMenuItem);
            this.viewRenderersGroup.ContextMenuItems.Add(this.compareModeMenuItem);
            this.viewRenderersGroup.ContextMenuReady += this.ShowContextMenu;
            this.viewRenderersGroup.OnElementClick += this.HeatMapStackPanelRenderer_OnElementClick;
            this.viewRenderersGroup.OnSettingsContextMenuClick += this.ViewRenderersGroup_OnSettingsContextMenuClick;

            this.loadingNotifier = new LoadingNotifier();
            this.loadingNotifier.OnNotify += this.LoadingNotifier_OnNotify;
            this.loadingNotifier.OnClear += this.LoadingNotifier_OnClear;

            // Created before the default modes below, because their setters walk this collection;
            // at this point it is empty, so they only sync the toolbar and renderers.
            dataCollection = new Dictionary<string, DataContainer>();

            this.globalCts = new CancellationTokenSource();
            this.loadingProcessor = new ActionBufferedProcessor();
            // The processor is started before any symbols can be added, because AddSymbolToHeatMap
            // and ReloadHistory push work onto it.
            this.loadingProcessor.Start();

            // The default history day is one day before the current UTC day, with the time set to
            // midnight.
            this.SelectedHistoryDate = Core.Instance.TimeUtils.DateTimeUtcNow.AddDays(-1).Date;
            this.View = MarketHeatMapView.Cells;
            this.Source = MarketHeatMapSource.Volume;
            // Defaults are applied through the setters so that the combo boxes, button visibility
            // and renderer view mode are all initialized.
            this.DataMode = MarketHeatMapDataType.Realtime;

            this.CustomPluginTitle = new SymbolsCountTitle()
            {
                GetSymbolsCount = () => this.dataCollection.Count,
            };

            // Registers the linking service that LinkingState, LinkingStateChanged and
            // PublishLinking rely on.
            this.RegisterService<LinkingPluginService>();
        }

        /// <summary>
        /// Receives the symbols passed in when the panel is opened, or re-resolves the symbols it
        /// already holds when none are passed.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // When a symbol sequence is passed, the notifier is started with its count in
            // historical mode. Each added symbol then queues a reload that increments the
            // notifier. Without that parameter, ResurrectSymbols refreshes the existing containers
            // instead.
            if (args?.GetParam("PARAMETER") is IEnumerable<Symbol> symbols)
            {
                if (this.DataMode == MarketHeatMapDataType.Historical && symbols.Count() > 0)
                    this.loadingNotifier.Start(symbols.Count(), LOADING_HISTORY);

                foreach (Symbol symbol in symbols)
                    this.AddSymbolToHeatMap(symbol);
            }
            else this.ResurrectSymbols();

            this.UpdateButtonsEnabitity();
        }

        /// <summary>
        /// Stacks the toolbar at the top of the client area and gives the renderer group the
        /// remaining space.
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            // The toolbar takes 30 pixels when shown and none when hidden.
            int toolbarHeight = base.ShowToolBar ? 30 : 0;

            if (this.toolBarRenderer != null)
            {
                this.toolBarRenderer.Layout.Margin = this.NonClientMargin;
                this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.toolBarRenderer.Layout.Height = toolbarHeight;
            }

            // The renderers get the non-client margin with its top increased by the toolbar
            // height, so with the toolbar shown they start 30 pixels lower.
            if (this.viewRenderersGroup != null)
                this.viewRenderersGroup.OnLayoutUpdated(this.NonClientMargin.AddTop(toolbarHeight));
        }

        /// <summary>
        /// Delete removes the selected tiles and Ctrl+A selects all tiles. Delete with nothing
        /// selected is neither handled nor passed to the base class; all other keys go to the base
        /// class.
        /// </summary>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            if (ev.Key == NativeKey.Delete)
            {
                DataContainer[] toDelete = this.viewRenderersGroup.SelectedItems.ToArray();
                if (toDelete.Length > 0)
                {
                    this.RemoveSelected(toDelete);
                    ev.Handled = true;
                }
            }
            else if (ev.Modifiers.HasFlag(NativeModifierKeys.Ctrl) && ev.Key == NativeKey.A)
            {
                // Ctrl+A selects every tile; it never reaches base.OnKeyDown.
                this.viewRenderersGroup.SelectAllItems();
                ev.Handled = true;
            }
            else base.OnKeyDown(ev);
        }

        public override void UpdateSettings()
        {
            base.UpdateSettings();

            // The abbreviate-volumes flag is static on BaseHeatMapViewItem, so the global
            // application setting is applied to all heat map items at once before the refresh.
            BaseHeatMapViewItem.UseAbbriviateVolume = (bool)Application.Instance.Settings.GetSettingValue("AbbreviateVolumes");

            if (this.viewRenderersGroup != null)
                this.viewRenderersGroup.Refresh();
        }

        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();

            // The counter starts at zero, so the first tick refreshes at once, resets it to
            // TICK_TO_REFRESH and is decremented to 3. Ticks two to four count down to zero, and
            // tick five refreshes again.
            if (this.tickCounter == 0)
            {
                this.tickCounter = TICK_TO_REFRESH;
                this.viewRenderersGroup?.Refresh();
            }

            --this.tickCounter;

            this.UpdateButtonsEnabitity();
        }

        /// <summary>
        /// Toolbar items are null-checked, but the context menu items are dereferenced directly, so
        /// this relies on Initialize having created them.
        /// </summary>
        public override void Localize()
        {
            base.Localize();

            if (this.symbolLookupButton != null)
                this.symbolLookupButton.Tooltip = "Add symbols".@_().ToUpper();

            if (this.clearAllButton != null)
                this.clearAllButton.Text = "Clear all".@_().ToUpper();

            if (this.viewModeComboBoxItem != null)
                this.viewModeComboBoxItem.Localize(this.PluginInfo.FolderName);

            if (this.sourceTypeComboBoxItem != null)
                this.sourceTypeComboBoxItem.Localize(this.PluginInfo.FolderName);

            if (this.instrumentListToolbarItem != null)
                this.instrumentListToolbarItem.Tooltip = "Saved lists".@_();

            // Menu texts are set here rather than in Initialize so that they follow language
            // changes.
            this.addSymbolsMenuItem.Text = "Add symbols".@_();
            this.removeSelectedMenuItem.Text = "Remove selected".@_();
            this.clearAllMenuItem.Text = "Clear all".@_();

            this.viewModeMenuItem.Text = "View mode".@_();
            this.cellViewModeMenuItem.Text = MarketHeatMapView.Cells.GetDescription().@_();
            this.treemapViewModeMenuItem.Text = MarketHeatMapView.Treemap.GetDescription().@_();

            this.compareModeMenuItem.Text = "Compare mode".@_();
            this.changeCompareModeMenuItem.Text = "By Change, %".@_();
            this.volumeCompareModeMenuItem.Text = "By Volume".@_();

            this.UpdateTitle();
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            this.viewRenderersGroup.OnThemeChanged();
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // Remove selected is enabled only while at least one tile is selected.
            this.removeSelectedMenuItem.Enabled = this.viewRenderersGroup.SelectedItems.Count > 0;

            base.ShowContextMenu(contextMenu);
        }

        /// <summary>
        /// Cancels pending history loads and stops the processor first, then detaches the handlers
        /// attached in Initialize and InitializeToolbar, drops symbol subscriptions and disposes
        /// the renderer group.
        /// </summary>
        public override void Dispose()
        {
            // Cancelling before stopping lets a job that is already running exit at its next token
            // check.
            this.globalCts?.Cancel();
            this.loadingProcessor?.Stop();

            if (this.loadingNotifier != null)
            {
                this.loadingNotifier.OnNotify -= this.LoadingNotifier_OnNotify;
                this.loadingNotifier.OnClear -= this.LoadingNotifier_OnClear;
            }

            if (this.symbolLookupButton != null)
                this.symbolLookupButton.OnSymbolSelected -= this.SymbolLookupButton_OnSymbolSelected;

            if (this.viewModeComboBoxItem != null)
                this.viewModeComboBoxItem.ValueChanged -= this.HeatMapViewModeRenderer_ValueChanged;

            if (this.sourceTypeComboBoxItem != null)
                this.sourceTypeComboBoxItem.ValueChanged -= this.HeatMapSourceTypeRenderer_ValueChanged;

            if (this.dataModeComboBoxItem != null)
                this.dataModeComboBoxItem.ValueChanged -= this.DataModeComboBoxItem_ValueChanged;

            if (this.prevHistoryDateButton != null)
                this.prevHistoryDateButton.OnMouseClick -= this.PrevHistoryDateButton_OnMouseClick;

            if (this.selectHistoryDateButton != null)
                this.selectHistoryDateButton.OnMouseClick -= this.SelectHistoryRangeButton_OnMouseClick;

            if (this.afterHistoryDateButton != null)
                this.afterHistoryDateButton.OnMouseClick -= this.AfterHistoryDateButton_OnMouseClick;

            // Every remaining symbol is unsubscribed, whatever the mode, so no symbol keeps a
            // reference to this panel after disposal.
            foreach (var item in this.dataCollection.Values)
                this.UnsubscribeSymbol(item.Symbol);

            if (this.viewRenderersGroup != null)
            {
                this.viewRenderersGroup.ContextMenuReady -= this.ShowContextMenu;
                this.viewRenderersGroup.OnElementClick -= this.HeatMapStackPanelRenderer_OnElementClick;
                this.viewRenderersGroup.Dispose();
            }

            if (this.symbolListContextMenuManager != null)
            {
                this.symbolListContextMenuManager.OnReplaceToWatchlistClick -= this.SymbolListContextMenuManager_OnReplaceToWatchlistClick;
                this.symbolListContextMenuManager.OnAppendToWatchlistClick -= this.SymbolListContextMenuManager_OnAppendToWatchlistClick;
            }

            base.Dispose();
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // Adds this panel's items to the base settings and then places them all in the
                // "View" visual group, the same group name
                // ViewRenderersGroup_OnSettingsContextMenuClick opens.
                var settings = base.Settings;

                var visualGroup = new SettingItemVisualGroup("View".@_());

                var soorceModes = MarketHeatMapUtils.GetLocalizedHeatmapSourceTypes().AsSelectItems();
                var viewModes = MarketHeatMapUtils.GetLocalizedHeatmapViewModes().AsSelectItems();
                var dataModes = MarketHeatMapUtils.GetLocalizedHeatmapDataModes().AsSelectItems();

                // Each selector's current value is a SelectItem with empty text carrying the
                // enum's int value; the setter casts that int back to the enum.
                settings.Add(new SettingItemSelectorLocalized("Compare Mode", new SelectItem(string.Empty, (int)this.Source), soorceModes) { Text = "Compare mode".@_(), });
                settings.Add(new SettingItemSelectorLocalized("View Mode", new SelectItem(string.Empty, (int)this.View), viewModes) { Text = "View mode".@_(), });
                settings.Add(new SettingItemSelectorLocalized("Data Mode", new SelectItem(string.Empty, (int)this.DataMode), dataModes) { Text = "Data mode".@_(), });
                // The date item is shown only while the "Data Mode" selector holds the Historical
                // option.
                settings.Add(new SettingItemDateTime("Selected date", this.selectedHistoryDate)
                {
                    Text = "Selected date".@_(),
                    Format = DatePickerFormat.Date,
                    Relation = new SettingItemRelationVisibility("Data Mode", dataModes.FirstOrDefault(s => s.Value.Equals((int)MarketHeatMapDataType.Historical))),
                });

                var symbolsList = new List<SettingItem>();
                foreach (KeyValuePair<string, DataContainer> kv in this.dataCollection)
                    symbolsList.Add(new SettingItemSymbol(kv.Value.Symbol.Name, kv.Value.Symbol));

                // A hidden group stores each current symbol, so the symbol list travels with the
                // settings without appearing in the settings screen.
                settings.Add(new SettingItemGroup("CurrentSymbols", symbolsList, 30)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });

                // The renderers' own settings travel as a nested group and are handed back to them
                // in the setter.
                settings.Add(new SettingItemGroup("ViewRenderersGroup", this.viewRenderersGroup.Settings, 40));

                settings.ApplyVisualGroup(visualGroup);

                return settings;
            }
            set
            {
                // Applies items in a fixed order: view, compare mode, data mode, date, renderer
                // settings, then symbols. Symbols restored here arrive after the data mode is set,
                // so they get the current mode and source when their containers are built.
                base.Settings = value;

                // Each selector is applied only when it is present and has a value; missing items
                // leave the current mode untouched.
                if (value.GetItemByName("View Mode") is SettingItemSelectorLocalized viewMode && viewMode.Value != null)
                    this.View = (MarketHeatMapView)((SelectItem)viewMode.Value).Value;

                if (value.GetItemByName("Compare Mode") is SettingItemSelectorLocalized soorceMode && soorceMode.Value != null)
                    this.Source = (MarketHeatMapSource)((SelectItem)soorceMode.Value).Value;

                if (value.GetItemByName("Data Mode") is SettingItemSelectorLocalized dataMode && dataMode.Value != null)
                    this.DataMode = (MarketHeatMapDataType)((SelectItem)dataMode.Value).Value;

                // Only the date part is compared and stored. A changed date triggers a forced
                // reload only for a user change; other changes just store the day for a later
                // reload.
                if (value.GetItemByName("Selected date") is SettingItemDateTime selectedDate)
                    if (selectedDate.Value is DateTime dateTime)
                        if (dateTime.Date != this.SelectedHistoryDate)
                        {
                            this.SelectedHistoryDate = dateTime.Date;
                            // Any reason other than UserChange skips the reload here, and the new
                            // day is used by the next ReloadHistory call.
                            if (selectedDate.ValueChangingReason == SettingItemValueChangingReason.UserChange)
                                this.ReloadHistory(true);
                        }

                if (value.GetItemByName("ViewRenderersGroup") is SettingItemGroup viewGroup && viewGroup.Value is IList<SettingItem> viewSettings)
                    this.viewRenderersGroup.Settings = viewSettings;

                // Restored symbols are added with allowToReload false, so no per-symbol history
                // job is queued. Containers without history are filled later by
                // ReloadHistory(false) from ResurrectSymbols.
                if (value.GetItemByName("CurrentSymbols") is SettingItemGroup symbolsGroup && symbolsGroup.Value is IList<SettingItem> symbols)
                    foreach (Symbol symbol in symbols.Select(i => i.Value as Symbol).ToList())
                        this.AddSymbolToHeatMap(symbol, false);
            }
        }

        public override IList<SettingItem> SettingsToLayout
        {
            get
            {
                var layoutSettings = new SettingsHolder(base.SettingsToLayout);
                // The symbol list is removed from the layout copy of the settings, so a saved
                // layout keeps the panel's modes but not its symbols.
                layoutSettings.Remove("CurrentSymbols");
                return layoutSettings.Values.ToList();
            }
        }

        #region Init Toolbar

        /// <summary>
        /// Creates the toolbar items in display order and keeps references to the interactive ones.
        /// It then attaches their handlers and creates both view renderers, which Initialize
        /// registers with the group afterwards.
        /// </summary>
        private void InitializeToolbar()
        {
            this.toolBarRenderer = new ToolBarRenderer(this.Window);
            this.toolBarRenderer.Initialize();
            this.toolBarRenderer.Padding = new NativeThickness(5, 5, 0, 0);
            this.toolBarRenderer.AllowScrolling = true;

            //add new symbol button
            this.toolBarRenderer.AddItem(this.symbolLookupButton = new ToolBarRendererSymbolLookupButtonItem
            {
                Padding = 5,
                Width = 20,
                Height = 20,
                Mode = ToolBarRendererImageButtonItemMode.Image,
                Glyph = "\uE914",
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
            });

            //load from collection
            this.toolBarRenderer.AddItem(this.instrumentListToolbarItem = new ToolBarRendererButtonItem
            {
                Width = 20,
                Height = 20,
                Padding = 5,
                Mode = ToolBarRendererImageButtonItemMode.Image,
                Glyph = "\uE91F"
            });

            this.toolBarRenderer.AddItem(new ToolBarRendererSeparatorItem
            {
                Padding = 5,
                Size = 20,
                StartCoord = 5,
            });

            //clear all button
            this.toolBarRenderer.AddItem(this.clearAllButton = new ToolBarRendererButtonItem
            {
                ContentType = ToolBarRendererButtonItemContentType.Text,
                Width = 95,
                Height = 20,
                Padding = 5,
                TextCorrectionY = -2,
                TextCorrectionX = -1,
                Mode = ToolBarRendererImageButtonItemMode.Image,
            });

            this.toolBarRenderer.AddItem(new ToolBarRendererSeparatorItem
            {
                Padding = 5,
                Size = 20,
                StartCoord = 5,
            });

            //view mode
            this.toolBarRenderer.AddItem(this.viewModeComboBoxItem = new ToolbarRendererComboBoxItem
            {
                Width = 110,
                Height = 20,
                Padding = 5,
                TextCorrectionY = -2,
                Items = MarketHeatMapUtils.GetLocalizedHeatmapViewModes(),
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
            });

            //source
            this.toolBarRenderer.AddItem(this.sourceTypeComboBoxItem = new ToolbarRendererComboBoxItem
            {
                Width = 110,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                Items = MarketHeatMapUtils.GetLocalizedHeatmapSourceTypes(),
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
            });

            this.toolBarRenderer.AddItem(new ToolBarRendererSeparatorItem
            {
                Padding = 5,
                Size = 20,
                StartCoord = 5,
            });

            //data mode
            this.toolBarRenderer.AddItem(this.dataModeComboBoxItem = new ToolbarRendererComboBoxItem
            {
                Width = 110,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                Items = MarketHeatMapUtils.GetLocalizedHeatmapDataModes(),
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
            });

            //historical nav
            this.toolBarRenderer.AddItem(this.prevHistoryDateButton = new ToolBarRendererButtonItem
            {
                Width = 20,
                Height = 20,
                Padding = 5,
                TextCorrectionY = -2,
                TextCorrectionX = -1,
                Glyph = "\uE90C",
                Mode = ToolBarRendererImageButtonItemMode.Image,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
            });

            this.toolBarRenderer.AddItem(this.selectHistoryDateButton = new ToolBarRendererButtonItem
            {
                Width = 95,
                Height = 20,
                Padding = 5,
                TextCorrectionY = -2,
                TextCorrectionX = -1,
                ContentType = ToolBarRendererButtonItemContentType.Text,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
            });

            this.toolBarRenderer.AddItem(this.afterHistoryDateButton = new ToolBarRendererButtonItem
            {
                Width = 20,
                Height = 20,
                Padding = 5,
                TextCorrectionY = -2,
                TextCorrectionX = -1,
                Glyph = "\uE904",
                Mode = ToolBarRendererImageButtonItemMode.Image,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
            });

            this.toolBarRenderer.AddItem(this.loadingLabelRendererItem = new ToolBarRendererLabelItem() 
            {
                Height = 20,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
                Padding = 5,
            });

            // Handlers are attached only after every item exists, because the handlers touch
            // several toolbar items. Dispose detaches the named ones.
            this.symbolLookupButton.OnSymbolSelected += this.SymbolLookupButton_OnSymbolSelected;
            this.viewModeComboBoxItem.ValueChanged += this.HeatMapViewModeRenderer_ValueChanged;
            this.sourceTypeComboBoxItem.ValueChanged += this.HeatMapSourceTypeRenderer_ValueChanged;
            this.dataModeComboBoxItem.ValueChanged += this.DataModeComboBoxItem_ValueChanged;
            this.clearAllButton.OnMouseClick += this.ClearAllButton_OnMouseClick;
            this.instrumentListToolbarItem.OnMouseClick += (arg)=> this.ShowSaveSymbolListScreen();
            this.selectHistoryDateButton.OnMouseClick += this.SelectHistoryRangeButton_OnMouseClick;
            this.prevHistoryDateButton.OnMouseClick += this.PrevHistoryDateButton_OnMouseClick;
            this.afterHistoryDateButton.OnMouseClick += this.AfterHistoryDateButton_OnMouseClick;

            // Cell view: fixed 90 by 90 tiles wrapped across rows with a 2 pixel gap, with user
            // sorting enabled.
            this.heatMapStackPanelRenderer = new MarketHeatMapCellStackPanelRenderer(this.Window)
            {
                CellHeight = 90,
                CellWidth = 90,
                PlacingType = ToolBarRendererPlacingType.Wrap,
                CellMargin = new NativeThickness(0, 0, 2, 2),
                Padding = new NativeThickness(2, 2, 0, 0),
                AllowSortCells = true,
            };

            this.treeMapRenderer = new TreeMapRenderer(this.Window)
            {
                AllowSortCells = true,
                CellMargin = new NativeThickness(2, 2, 0, 0),
                Padding = new NativeThickness(0, 0, 2, 2),
            };
        }

        #endregion Init Toolbar

        /// <summary>
        /// Replaces every container's symbol with a fresh instance from Core built from its create
        /// info, skipping symbols whose state is Fabricated. In realtime mode each replaced symbol
        /// is resubscribed; in historical mode only containers without loaded history are loaded.
        /// </summary>
        private void ResurrectSymbols()
        {
            // Symbols in the Fabricated state keep their current instance and subscriptions.
            foreach (DataContainer dataContainer in this.dataCollection.Values)
                if (dataContainer.Symbol.State != BusinessObjectState.Fabricated)
                {
                    this.UnsubscribeSymbol(dataContainer.Symbol);
                    // The old instance is unsubscribed before it is replaced, so no handler stays
                    // attached to a symbol the panel no longer holds.
                    dataContainer.Symbol = Core.Instance.GetSymbol(dataContainer.Symbol.CreateInfo());

                    if (this.DataMode == MarketHeatMapDataType.Realtime)
                        this.SubscribeSymbol(dataContainer.Symbol);
                }

            // Passing false limits the load to containers whose HistoricalData is still null.
            if (this.DataMode == MarketHeatMapDataType.Historical)
                this.ReloadHistory(false);
        }

        /// <summary>
        /// Clear all is enabled only when symbols are present. The saved-lists button is enabled
        /// when there are symbols to save or saved lists to load.
        /// </summary>
        private void UpdateButtonsEnabitity()
        {
            this.clearAllButton.Enabled = this.dataCollection.Any();
            this.instrumentListToolbarItem.Enabled = this.dataCollection.Count > 0 || Core.Instance.SymbolListManager.Count > 0;
        }

        #region Symbols Collection

        /// <summary>
        /// Replacing a list clears all tiles and subscriptions first, then adds the list's symbols.
        /// </summary>
        private void SymbolListContextMenuManager_OnReplaceToWatchlistClick(SymbolList symbolList)
        {
            this.ClearAll();
            this.AddSymbolsList(symbolList);
        }

        private void SymbolListContextMenuManager_OnAppendToWatchlistClick(SymbolList symbolList) => this.AddSymbolsList(symbolList);

        /// <summary>
        /// Adds every symbol of a saved list. In historical mode the notifier is started with the
        /// list's count, and each added symbol's queued reload advances it.
        /// </summary>
        private void AddSymbolsList(SymbolList symbolList)
        {
            if (this.DataMode == MarketHeatMapDataType.Historical && symbolList.Symbols.Count() > 0)
                this.loadingNotifier.Start(symbolList.Symbols.Count(), LOADING_HISTORY);

            foreach (Symbol symbol in symbolList.Symbols)
            {
                // Each stored symbol is resolved to the live instance held by Core before it is
                // added.
                Symbol liveSymbol = Core.Instance.GetSymbol(symbol.CreateInfo());
                this.AddSymbolToHeatMap(liveSymbol);

                // The view and title are refreshed after each symbol, so tiles appear one by one.
                this.viewRenderersGroup.Refresh();

                this.UpdateTitle();
            }

            this.UpdateButtonsEnabitity();
        }

        /// <summary>
        /// Opens the saved-lists menu at the top-left corner of its toolbar button, in screen
        /// coordinates, offering the current symbols for saving. Append and replace choices come
        /// back through the handlers above.
        /// </summary>
        private void ShowSaveSymbolListScreen()
        {
            var po = this.toolBarRenderer.PointToScreen(this.instrumentListToolbarItem.ClientRectangle.X, this.instrumentListToolbarItem.ClientRectangle.Y);

            this.symbolListContextMenuManager.ShowContextMenu(this.dataCollection.Values.Select(s => s.Symbol).ToList(), po);
        }

        /// <summary>
        /// Shows progress only for the history-loading notification, as the localized "Loading..."
        /// followed by the percent value.
        /// </summary>
        private void LoadingNotifier_OnNotify(string notification, int currentIndex, int totalCount, double percent)
        {
            if (notification == LOADING_HISTORY)
            {
                this.loadingLabelRendererItem.Text = "Loading...".@_() + $" {percent}%";
            }
        }

        /// <summary>
        /// Empties the toolbar label once the notifier is cleared.
        /// </summary>
        private void LoadingNotifier_OnClear()
        {
            this.loadingLabelRendererItem.Text = string.Empty;
        }

        #endregion Symbols Collection

        #region Renderers change events

        /// <summary>
        /// These three handlers forward a combo box selection to the matching property setter and
        /// ignore a null selection.
        /// </summary>
        private void HeatMapSourceTypeRenderer_ValueChanged()
        {
            if (this.sourceTypeComboBoxItem.SelectedItem != null)
                this.Source = (MarketHeatMapSource)this.sourceTypeComboBoxItem.SelectedItem.Value;
        }

        private void HeatMapViewModeRenderer_ValueChanged()
        {
            if (this.viewModeComboBoxItem.SelectedItem != null)
                this.View = (MarketHeatMapView)this.viewModeComboBoxItem.SelectedItem.Value;
        }

        private void DataModeComboBoxItem_ValueChanged()
        {
            if (this.dataModeComboBoxItem.SelectedItem != null)
                this.DataMode = (MarketHeatMapDataType)this.dataModeComboBoxItem.SelectedItem.Value;
        }

        #endregion Renderers change events

        #region Symbol Lookup Event

        /// <summary>
        /// Called for each symbol chosen in the lookup. The first symbol of a request, at index 0,
        /// starts the notifier with the size of the whole request, so later symbols only advance it
        /// through their queued reloads.
        /// </summary>
        private void SymbolLookupButton_OnSymbolSelected(SymbolLookupEventArgs obj)
        {
            if (this.DataMode == MarketHeatMapDataType.Historical && obj.SymbolIndex == 0)
                this.loadingNotifier.Start(obj.RequestedSymbols.Count, LOADING_HISTORY);

            this.AddSymbolToHeatMap(obj.LiveSymbol);

            this.viewRenderersGroup.Refresh();

            this.UpdateTitle();

            this.UpdateButtonsEnabitity();
        }

        /// <summary>
        /// Creates and registers a container for a symbol unless its unique ID is already present.
        /// allowToReload false skips the historical load, as used when restoring symbols from
        /// settings.
        /// </summary>
        private void AddSymbolToHeatMap(Symbol symbol, bool allowToReload = true)
        {
            // Duplicates are decided by GetReallyUniqueID; a second add of the same symbol changes
            // nothing and queues no load.
            if (!this.dataCollection.ContainsKey(symbol.GetReallyUniqueID()))
            {
                var container = new DataContainer() { Symbol = symbol, Source = this.source, DataType = this.DataMode };

                // Realtime symbols are subscribed at once. Historical symbols queue a
                // single-container load, unless allowToReload is false.
                if (this.DataMode == MarketHeatMapDataType.Realtime)
                    this.SubscribeSymbol(symbol);
                else if (this.DataMode == MarketHeatMapDataType.Historical && allowToReload)
                    this.loadingProcessor.Push(() =>
                    {
                        // The date and token are read when the job runs, not when it is queued, so
                        // a date change or AbortLoading before then affects this load.
                        container.Reload(this.SelectedHistoryDate, this.globalCts.Token);
                        this.loadingNotifier.IncreaseIndex();
                    });

                // The container is stored and handed to the renderers in the same step, so both
                // sets stay equal.
                this.dataCollection[symbol.GetReallyUniqueID()] = container;
                this.viewRenderersGroup.AddDataContainer(container);
            }
        }

        #endregion Symbol Lookup Event

        #region Rernederers call action

        /// <summary>
        /// A tile click publishes its symbol to linked panels in the symbol scope; a null container
        /// or symbol is ignored.
        /// </summary>
        private void HeatMapStackPanelRenderer_OnElementClick(DataContainer dataContainer)
        {
            if (dataContainer != null && dataContainer.Symbol != null)
                this.PublishLinking(LinkingScope.Symbol, dataContainer.Symbol);
        }

        /// <summary>
        /// Opens the panel settings on the "View" group built by the Settings getter.
        /// </summary>
        private void ViewRenderersGroup_OnSettingsContextMenuClick()
        {
            this.ShowPanelSettings("View");
        }

        #endregion Rernederers call action

        #region Clear all Event
        private void ClearAllButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            this.ClearAll();
        }
        #endregion Clear all Event

        #region History Navigation Event
        /// <summary>
        /// Opens the date picker popup plugin just below the date button, passing the current day
        /// and a callback. The callback ignores a value equal to the current day and otherwise
        /// stores it and forces a reload.
        /// </summary>
        private void SelectHistoryRangeButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // The popup is anchored at the button's bottom-left corner, converted to screen
            // coordinates.
            Point po = this.toolBarRenderer.PointToScreen(this.selectHistoryDateButton.ClientRectangle.Left, this.selectHistoryDateButton.ClientRectangle.Bottom);

            var datePickerPopupPluginParameters = new PluginParameters()
                .Add("POSITION", po)
                .Add("UPDATE_ACTION", new Action<DateTime>((a) =>
                {
                    // An exact DateTime comparison; choosing the day already shown queues no
                    // reload.
                    if (a == this.SelectedHistoryDate)
                        return;

                    this.SelectedHistoryDate = a;
                    this.ReloadHistory(true);
                }))
                .Add("PARAMETER", this.SelectedHistoryDate);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "DatePickerPopupPlugin",
                Parameters = datePickerPopupPluginParameters,
            });
        }

        /// <summary>
        /// The next and previous buttons move the day by exactly one and always force a full
        /// reload, even if the day has no data.
        /// </summary>
        private void AfterHistoryDateButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            this.SelectedHistoryDate = this.selectedHistoryDate.AddDays(1);
            this.ReloadHistory(true);
        }

        private void PrevHistoryDateButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            this.SelectedHistoryDate = this.selectedHistoryDate.AddDays(-1);
            this.ReloadHistory(true);
        }
        #endregion History Navigation Event

        #region Data Collection Controll

        /// <summary>
        /// Works on an array copy of the values because RemoveSelected removes entries from the
        /// dictionary, which cannot be changed while it is being enumerated.
        /// </summary>
        private void ClearAll()
        {
            this.RemoveSelected(this.dataCollection.Values.ToArray());
        }

        /// <summary>
        /// Removes each given container from the dictionary, its symbol's subscriptions and the
        /// renderers, then refreshes the title and buttons once.
        /// </summary>
        private void RemoveSelected(params DataContainer[] dataContainers)
        {
            foreach (var dataContainer in dataContainers)
            {
                var key = dataContainer.Symbol.GetReallyUniqueID();

                // Removing a key that is absent, such as a duplicate in the array, leaves the
                // dictionary unchanged.
                this.dataCollection.Remove(key);
                this.UnsubscribeSymbol(dataContainer.Symbol);
                this.viewRenderersGroup.RemoveDataContainer(dataContainer);
            }

            this.UpdateTitle();

            this.UpdateButtonsEnabitity();
        }

        #endregion Data Collection Controll

        #region Subscriptions

        /// <summary>
        /// Null symbols are ignored. Callers unsubscribe first where a symbol may already be
        /// subscribed, so handlers are not attached twice.
        /// </summary>
        private void SubscribeSymbol(Symbol symbol)
        {
            if (symbol == null)
                return;

            symbol.NewQuote += this.Symbol_NewQuote;
            symbol.NewLast += this.Symbol_NewLast;
        }

        /// <summary>
        /// Null is ignored. For a standard event, removing a handler that was never added leaves it
        /// unchanged, so this can be called in any mode.
        /// </summary>
        private void UnsubscribeSymbol(Symbol symbol)
        {
            if (symbol == null)
                return;

            symbol.NewQuote -= this.Symbol_NewQuote;
            symbol.NewLast -= this.Symbol_NewLast;
        }

        private void Symbol_NewLast(Symbol symbol, Last last) { }
        private void Symbol_NewQuote(Symbol symbol, Quote quote) { }

        #endregion Subscriptions

        /// <summary>
        /// Gathers the connection IDs that every held symbol depends on, removes duplicates, and
        /// declares this panel a child of those connections.
        /// </summary>
        public override ConnectionDependency GetConnectionStateDependency()
        {
            List<string> conns = new List<string>();

            foreach (var dataContainer in this.dataCollection.Values)
            {
                var dp = dataContainer.Symbol.GetConnectionStateDependency();
                conns.AddRange(dp.DependentConnectionsIds);
            }

            // Distinct keeps each connection once when several symbols share it; with no symbols
            // the list is empty.
            return new ConnectionDependency()
            {
                    Behavior = ConnectionDependencyBehavior.Parent,
                    DependentConnectionsIds = conns.Distinct().ToArray(),
            };
        }

        /// <summary>
        /// Cancels any running load and queues one job that loads history for all containers
        /// present at call time. forceReload false loads only containers that have no
        /// HistoricalData yet.
        /// </summary>
        private void ReloadHistory(bool forceReload)
        {
            // Cancels the previous token and installs a fresh one before this job is queued, so
            // earlier jobs stop at their next check while this job runs.
            this.AbortLoading();

            // Containers added after this snapshot are not part of this job; a later AbortLoading
            // also cancels this job once it starts.
            DataContainer[] containers = this.dataCollection.Values.ToArray();

            this.loadingProcessor.Push(() =>
            {
                this.loadingNotifier.Start(containers.Length, LOADING_HISTORY);

                // The token is read when the job starts, so it belongs to the most recent
                // AbortLoading before that moment.
                var cts = this.globalCts.Token;
                foreach (DataContainer dataContainer in containers)
                {
                    // A cancelled job returns without Finish or a refresh; the job that replaced
                    // it restarts the notifier with its own count.
                    if (cts.IsCancellationRequested)
                        return;
                    
                    // With forceReload false, containers that already hold history are skipped,
                    // yet they still advance the progress index so the total is reached.
                    if (forceReload || dataContainer.HistoricalData == null)
                        dataContainer.Reload(this.SelectedHistoryDate, cts);
                    
                    this.loadingNotifier.IncreaseIndex();
                }

                // Finish and a final refresh run only when the loop completes without
                // cancellation.
                this.loadingNotifier.Finish();
                this.viewRenderersGroup.Refresh();
            });
        }

        /// <summary>
        /// Cancels every job holding the current token and installs a new source for later jobs.
        /// </summary>
        private void AbortLoading()
        {
            this.globalCts?.Cancel();
            this.globalCts = new CancellationTokenSource();
        }

        #region ILinkable
        /// <summary>
        /// Linking state and its change event are both delegated to the LinkingPluginService
        /// registered in Initialize, so they can be used only after Initialize has run.
        /// </summary>
        public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;

        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => this.GetService<LinkingPluginService>().LinkingStateChanged += value;
            remove => this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
        }
        #endregion ILinkable

    }
}
