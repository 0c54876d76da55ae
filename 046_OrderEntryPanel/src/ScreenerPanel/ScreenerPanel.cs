/*
 * Hosts a screener panel in which the user picks a permitted connection, builds filter conditions
 * in an embedded expression editor and runs scans whose symbols appear in a child watchlist
 * plugin. Choosing a connection loads its operands through ScreenerManager and then rebuilds the
 * editor's container, and a scan sends that container with the result limit and shows the response
 * in the watchlist. Condition sets can be saved, renamed, deleted and reapplied through the shared
 * ScreenerManager container cache. The watchlist is opened or found by ID, embedded below the
 * editor, and kept there with a top margin. That margin comes from a browser script that reports
 * the editor's height back to the plugin. An async timer drives auto scans, title refreshes and
 * the retry loop that reattaches a watchlist restored from saved settings.
 */
using ScreenerDataModelsLibrary;
using ScreenerPanel.Connection;
using ScreenerPanel.APIClient;
using ScreenerPanel.DbApi;
using ScreenerPanel.DbApi.Models;
using ScreenerPanel.Enums;
using ScreenerPanel.Models;
using ScreenerPanel.Serializer.Utils;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Schema.Cached;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.FilterSeries;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using PluginsContainerPlugin;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;
using TradingPlatform.PresentationLayer.Renderers.Table;
using System.Reflection.Metadata.Ecma335;
using System.Text.Json;
using static PluginsContainerPlugin.PluginsContainerPlugin;
using static System.Text.RegularExpressions.Regex;
using static ScreenerPanel.Connection.Constants;


namespace ScreenerPanel
{
    /// <summary>
    /// Keeps its own fields for connection, scan and watchlist state, and forwards data export,
    /// alert data, key presses, settings and template saving to the embedded watchlist whenever one
    /// is attached.
    /// </summary>
    public sealed class ScreenerPanel : Plugin, ILinkable
    {
        /// <summary>
        /// Top margin in pixels for the watchlist: the editor's reported height plus 30. It is set
        /// by OnHeightChanged and read by OnLayoutUpdated.
        /// </summary>
        private int expressionControllerHeight;
        private string selectedConnectionId;
        /// <summary>
        /// Each operand load gets a new source. Cancelling the old one makes a load that finishes
        /// late drop its results.
        /// </summary>
        private CancellationTokenSource loadOperandsCts;
        /// <summary>
        /// Replaced on every scan, so the results of a superseded scan are not pushed to the
        /// watchlist.
        /// </summary>
        private CancellationTokenSource runScanCts;
        /// <summary>
        /// Hidden table, used only as the last fallback when TableAlertsData finds alert data
        /// neither on the watchlist nor on the base class.
        /// </summary>
        private Table fakeTable;
        private ExpressionManager expressionManager;
        /// <summary>
        /// Expression containers read from saved settings, keyed by connection ID.
        /// RepopulateAvailableOperands applies an entry once that connection's operands are loaded
        /// and then removes it.
        /// </summary>
        private Dictionary<string, ExpressionContainer> containersCache;
        private ExpressionContainerViewControllerContext expressionControllerContext;
        private ExpressionContainerViewController expressionController;
        private DropDownViewController selectConnectionController;
        private LabelViewController currentStatusController;
        private ButtonViewController runScanButtonController;
        private ButtonViewController autoScanButtonController;
        private NumericViewController resultsLimitNumericViewController;
        /// <summary>
        /// ID of a saved watchlist that still has to be found and embedded. While it is non-empty,
        /// OnAsyncTimer keeps asking for that plugin, and OnPluginStateChanged does not open a new
        /// one.
        /// </summary>
        private string restoreScreenerWatchlistId;
        private IPlugin screenerWatchlistPlugin;
        /// <summary>
        /// Watchlist settings from a layout or duplicate. They are applied to the watchlist when it
        /// is embedded.
        /// </summary>
        private IList<SettingItem> screenerWatchlistSettings;
        private bool noDataState;
        private bool isScreenerWatchlistVisible;
        private ScreenerRunScanStatus runScanStatus;
        private ICustomPluginTitle screenerCustomTitle;
        private bool isAutoScanActive;

        /// <summary>
        /// Three units wide by two units high.
        /// </summary>
        public override Size DefaultSize => new Size(UnitSize.Width * 3, UnitSize.Height * 2);

        /// <summary>
        /// Plugin for allow saving templates. Only for not child plugins 
        /// </summary>
        public override bool AllowSaveTemplates => true;

        /// <summary>
        /// selected connection ID for operands
        /// </summary>
        public string SelectedConnectionId
        {
            get
            {
                return selectedConnectionId;
            }
            // Each assignment, even of the same value, cancels any pending operand load and starts
            // a new one for the given connection.
            set
            {
                selectedConnectionId = value;
                if (expressionManager != null)
                    expressionManager.ConnectionId = value;

                RepopulateAvailableOperands();
            }
        }

        /// <summary>
        /// plugin sets it true when no connected connections are available for screening
        /// </summary>
        public bool NoDataState
        {
            get
            {
                return noDataState;
            }
            // True hides the toolbar and the watchlist and shows the not-found screen. False does
            // the reverse. The custom title is dropped while this is true.
            set
            {
                noDataState = value;

                Window.Browser.UpdateHtml("notFoundScreen", value ? HtmlAction.Show : HtmlAction.Hide, "none");
                Window.Browser.UpdateHtml("toolbar", value ? HtmlAction.Hide : HtmlAction.Show, "none");

                IsScreenerWatchlistVisible = !value;

                UpdateCustomTitle();
            }
        }

        /// <summary>
        /// Are to show watchlist table
        /// </summary>
        public bool IsScreenerWatchlistVisible
        {
            get
            {
                return isScreenerWatchlistVisible;
            }
            // The flag is stored at once and applied to the watchlist layout later on the window's
            // thread. If no watchlist is embedded yet, EmbedScreenerWatchlistPlugin reads the
            // stored flag when it attaches one.
            set
            {
                isScreenerWatchlistVisible = value;

                Window.InvokeAsync(() =>
                {
                    if (screenerWatchlistPlugin?.Window?.Layout is INativeLayout watchlistWindowLayout)
                        watchlistWindowLayout.Visible = value;

                    return true;
                });
            }
        }

        /// <summary>
        /// Setting this property also writes a message into the watchlist table. Ready and Empty
        /// both show the same no-symbols text. Any status not listed in the switch leaves the
        /// current table message as it is. OnAsyncTimer reads Wait to avoid starting an auto scan
        /// while one is running.
        /// </summary>
        internal ScreenerRunScanStatus RunScanStatus
        {
            get
            {
                return runScanStatus;
            }
            private set
            {
                runScanStatus = value;

                switch (value)
                {
                    case ScreenerRunScanStatus.Ready:
                    case ScreenerRunScanStatus.Empty:
                        screenerWatchlistPlugin?.Populate(new PluginParameters().Add("TableMessage", loc._("No symbols...")).Add("TableMessageComment", loc._("No symbols...")));
                        break;
                    case ScreenerRunScanStatus.Wait:
                        screenerWatchlistPlugin?.Populate(new PluginParameters().Add("TableMessage", loc._("Wait to scan response...")).Add("TableMessageComment", loc._("Wait to scan response...")));
                        break;
                    case ScreenerRunScanStatus.TimeOut:
                        screenerWatchlistPlugin?.Populate(new PluginParameters().Add("TableMessage", loc._("TimeOut")).Add("TableMessageComment", loc._("TimeOut")));
                        break;
                    case ScreenerRunScanStatus.Error:
                        screenerWatchlistPlugin?.Populate(new PluginParameters().Add("TableMessage", loc._("Error")).Add("TableMessageComment", loc._("Error")));
                        break;
                }
            }
        }

        /// <summary>
        /// Is pluggin in autoscan state
        /// </summary>
        internal bool IsAutoScanActive
        {
            get
            {
                return isAutoScanActive;
            }
            // Keeps the toolbar button's checked state in line with the flag. Turning auto scan on
            // stamps LastScanDateTime, because OnAsyncTimer never auto scans while that value is
            // still default. With the 20 second default delay, the first auto scan therefore runs
            // about 20 seconds after it is switched on.
            private set
            {
                isAutoScanActive = value;

                autoScanButtonController.Checked = value;
                if (isAutoScanActive)
                {
                    LastScanDateTime = Core.Instance.TimeUtils.DateTimeUtcNow; // to avoid big delay for first scan
                }
            }
        }

        /// <summary>
        /// Auto scan time delay in seconds 
        /// </summary>
        internal int AutoScanDelayInSec { get; private set; }

        /// <summary>
        /// Time when plugin was last scanned
        /// </summary>
        internal DateTime LastScanDateTime { get; private set; }

        public static IList<SettingItem> GeneralSettings
        {
            // Exposes the shared container cache settings as one hidden group, so saved condition
            // sets persist with the general settings and not with each panel.
            get
            {
                return new List<SettingItem>() {new SettingItemGroup("ContainersCache", ScreenerManager.Instance.ContainersCache.Settings) { VisibilityMode = VisibilityMode.HiddenInInterface } };
            }
			set
			{
				// The value is applied only when a ContainersCache item exists and its value is a
				// setting list. Otherwise the cache settings stay as they are.
				if (value.GetItemByName("ContainersCache") is SettingItem settingItem &&
					settingItem?.Value as IList<SettingItem> is IList<SettingItem> saveCacheInterval)
				{
					ScreenerManager.Instance.ContainersCache.Settings = saveCacheInterval;
				}
			}
		}

		/// <summary>
		/// The ALLOW_MANUAL_CREATION custom property is passed to the platform along with the panel
		/// metadata.
		/// </summary>
		public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "ScreenerPanel",
                Title = loc.key("Screener"),
                Group = PluginGroup.Panels,
                ShortName = "Scr",
                SortIndex = 50,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    AllowFullScreenButton = false,
                },
                AllowSettings = true,
                CustomProperties = new Dictionary<string, object>() { { "ALLOW_MANUAL_CREATION", true } }
            };
        }

        /// <summary>
        /// Builds every view controller before anything sets IsAutoScanActive, because its setter
        /// writes to the auto scan button. The linking service is registered last, and LinkingState
        /// and LinkingStateChanged look it up later.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            AllowDataExport = true;
            AlertsAllowed = true;

            // Changes to the shared cache come from any screener panel, and they turn this panel's
            // save and import buttons on or off. Dispose unsubscribes these handlers.
            ScreenerManager.Instance.ContainersCache.OnContainerAdded += ContainersCache_OnContainerAdded;
            ScreenerManager.Instance.ContainersCache.OnContainerRemoved += ContainersCache_OnContainerRemoved;

            fakeTable = new Table(Window);
            fakeTable.Initialize();
            fakeTable.Layout.Visible = false;

            expressionManager = new ExpressionManager();
            containersCache = new Dictionary<string, ExpressionContainer>();

            selectConnectionController = new DropDownViewController(Window.Browser, "selectConnection");
            selectConnectionController.Initialize();
            selectConnectionController.ValueChanged += SelectConnectionController_ValueChanged;
            selectConnectionController.Populate();

            runScanButtonController = new ButtonViewController(Window.Browser, "runScan");
            runScanButtonController.Initialize();
            runScanButtonController.Populate();
            runScanButtonController.Click += RunScanButtonController_Click;

            autoScanButtonController = new ButtonViewController(Window.Browser, "autoScan");
            autoScanButtonController.Initialize();
            autoScanButtonController.Populate();
            autoScanButtonController.Click += AutoScanButtonController_Click;

            // The result limit starts at 10 whole results with a minimum of 0. RunScanAsync reads
            // this value and casts it to int for each scan.
            resultsLimitNumericViewController = new NumericViewController(Window.Browser, "limit_numeric");
            resultsLimitNumericViewController.Initialize();
            resultsLimitNumericViewController.Minimum = 0;
            resultsLimitNumericViewController.Increment = 1;
            resultsLimitNumericViewController.DecimalPlaces = 0;
            resultsLimitNumericViewController.Value = 10;
            autoScanButtonController.Populate();

            currentStatusController = new LabelViewController(Window.Browser, "currentStatusLabel");
            currentStatusController.Initialize();
            currentStatusController.Populate();
            currentStatusController.Text = string.Empty;

            // The operand list is a snapshot taken now. RepopulateAvailableOperands replaces it
            // after each load, because later changes to the manager do not reach this array.
            expressionControllerContext = new ExpressionContainerViewControllerContext
            {
                Factory = new ExpressionModelFactory(expressionManager),
                AvailableOperands = [.. expressionManager.AvaliableExpressionOperands]
            };

            ExpressionContainerViewControllerConfig vcConfig = new ExpressionContainerViewControllerConfig();
            expressionController = new ExpressionContainerViewController(Window.Browser, expressionControllerContext, vcConfig, "conditionContainer");
            // The editor and the manager share one container instance. Every later swap assigns
            // the same object to both, so a scan runs exactly what the editor shows.
            expressionController.ExpressionContainer = expressionManager.ExpressionContainer;
            expressionController.Initialize();
            expressionController.Populate();
            expressionController.OnExpressionItemAdded += ExpressionController_OnExpressionItemAdded;
            expressionController.OnExpressionItemRemoved += ExpressionController_OnExpressionItemRemoved;
            expressionController.OnExpressionListAdded += ExpressionController_OnExpressionListAdded;
            expressionController.OnExpressionListRemoved += ExpressionController_OnExpressionListRemoved;
            expressionController.OnCollapseStateChanged += ExpressionController_OnCollapseStateChanged;
            expressionController.OnSave += ExpressionController_OnSave;
            expressionController.OnImport += ExpressionController_OnImport;

            // Registers a C# handler for the element event, then installs a browser-side
            // OnHeightChanged function that forwards its arguments through bound.onEvent. The
            // script in UpdateExpressionControllerHeight calls that function, so both steps are
            // needed before any height update can reach the plugin.
            Window.Browser.AddEventHandler("conditionContainer", "OnHeightChanged", OnHeightChanged, true, "value");
            Window.Browser.UpdateHtml("", HtmlAction.Script, @"document.getElementById(""conditionContainer"").OnHeightChanged = function (args) {
                bound.onEvent(""conditionContainer"", ""OnHeightChanged"", args);
            }");

            Window.WindowStateChanged += Window_WindowStateChanged;

            expressionController.ShowCollapseButton = true;
            expressionController.ShowSaveButton = true;
            expressionController.ShowImportButton = true;
            expressionController.ShowActiveSwitcher = false;
            expressionController.ShowDuplicateButton = false;
            expressionController.ShowRemoveBlockButton = false;
            expressionController.ShowMoveDownButton = false;
            expressionController.ShowMoveUpButton = false;
            expressionController.ShowContainerParameters = false;
            expressionController.ShowRemoveConfirmation = true;

            IsAutoScanActive = false;
            AutoScanDelayInSec = 20;

            RegisterService<LinkingPluginService>();
        }

        /// <summary>
        /// Rebuilds the connection list from connected connections that pass the "Allow screener"
        /// rule. It keeps the previous selection when that connection is still listed and otherwise
        /// picks the first one. With an empty list, nothing is selected and the panel switches to
        /// the no-data state.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            var previousConnectionId = SelectedConnectionId;
            // Clearing the selection before the items are replaced means the selected item is
            // always one of the new items or null.
            selectConnectionController.SelectedItem = null;
            selectConnectionController.Items = Core.Instance.Connections.Connected
                .Where(connection => Core.Instance.RulesManager.IsAllowed("Allow screener", connection.Id).Status == TradingOperationStatus.OK)
                .Select(c => new ComboItem(c.Name, c.Id)).ToList();
            if (selectConnectionController.Items.Count > 0)
            {
                if (!string.IsNullOrEmpty(previousConnectionId))
                {
                    var selectedItem = selectConnectionController.Items.FirstOrDefault(i => i.Value.Equals(previousConnectionId));
                    if (selectedItem != null)
                    {
                        selectConnectionController.SelectedItem = selectedItem;
                    }
                    else
                    {
                        selectConnectionController.SelectedItem = selectConnectionController.Items.First();
                    }
                }
                else
                {
                    selectConnectionController.SelectedItem = selectConnectionController.Items.First();
                }
            }

            NoDataState = !selectConnectionController.Items.Any();

            UpdateExpressionControllerHeight();
            UpdateButtonsEnability();
            UpdateTitle();
		}

        /// <summary>
        /// Pushes the watchlist below the editor by adding the measured editor height to the top of
        /// the non-client margin.
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (screenerWatchlistPlugin?.Window?.Layout != null)
                screenerWatchlistPlugin.Window.Layout.Margin = NonClientMargin.AddTop(expressionControllerHeight);
        }

        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();

            // Refreshes the title whenever the watchlist's custom text has changed since the title
            // was last composed.
            if (screenerCustomTitle != null && !NoDataState && TitleWithDetails != (Title + screenerCustomTitle.Text))
            {
                UpdateCustomTitle();
            }

            // An auto scan starts only when auto scan is on, a connection is available, no scan is
            // waiting and the delay has passed. For example, with the last scan at 10:00:00 and a
            // 20 second delay, a tick at 10:00:19 does nothing and a tick at 10:00:21 starts a
            // hidden scan.
            if (IsAutoScanActive && !NoDataState && RunScanStatus != ScreenerRunScanStatus.Wait)
            {
                if (LastScanDateTime != default(DateTime))
                {
                    if ((Core.Instance.TimeUtils.DateTimeUtcNow - LastScanDateTime).TotalSeconds >= AutoScanDelayInSec)
                    {
                        RunScanAsync(true);
                    }
                }
            }

            // Retries on every timer tick until the platform returns the saved watchlist and that
            // plugin has passed Initialized. Only then is the pending ID cleared, so the plugin is
            // embedded once, on the window's thread.
            if (!string.IsNullOrEmpty(restoreScreenerWatchlistId) && PluginState > PluginState.Initialized)
            {
                TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(new ApplicationCommandGetPluginByID()
                {
                    ID = restoreScreenerWatchlistId,
                    CallerPlugin = this,
                    CommandCallback = p =>
                    {
                        if (p != null && ((Plugin)p).PluginState > PluginState.Initialized)
                        {
                            restoreScreenerWatchlistId = null;

                            Window.InvokeAsync(() =>
                            {
                                EmbedScreenerWatchlistPlugin(p);
                                return true;
                            });
                        }
                    }
                });
            }
        }

        /// <summary>
        /// Detaches every handler added in Initialize and in EmbedScreenerWatchlistPlugin. The
        /// watchlist itself is not disposed here: its two events are unsubscribed and the reference
        /// is dropped.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();

            if (expressionController != null)
            {
                expressionController.OnExpressionItemAdded -= ExpressionController_OnExpressionItemAdded;
                expressionController.OnExpressionItemRemoved -= ExpressionController_OnExpressionItemRemoved;
                expressionController.OnExpressionListAdded -= ExpressionController_OnExpressionListAdded;
                expressionController.OnExpressionListRemoved -= ExpressionController_OnExpressionListRemoved;
                expressionController.OnCollapseStateChanged -= ExpressionController_OnCollapseStateChanged;
                expressionController.OnSave -= ExpressionController_OnSave;
                expressionController.OnImport -= ExpressionController_OnImport;

                expressionController.Dispose();
            }
            if (runScanButtonController != null)
            {
                runScanButtonController.Click -= RunScanButtonController_Click;
                runScanButtonController.Dispose();
            }
            if (autoScanButtonController != null)
            {
                autoScanButtonController.Click -= AutoScanButtonController_Click;
                autoScanButtonController.Dispose();
            }
            resultsLimitNumericViewController?.Dispose();
            if (selectConnectionController != null)
            {
                selectConnectionController.ValueChanged -= SelectConnectionController_ValueChanged;
                selectConnectionController.Dispose();
            }
            if (screenerWatchlistPlugin != null)
            {
                screenerWatchlistPlugin.UnSubscribeEvent("OnActionButtonClick", OnWatchlistActionButton_Click);
                screenerWatchlistPlugin.UnSubscribeEvent("SelectedSymbolChanged", OnWatchlistSelectedSymbolChanged);

                screenerWatchlistPlugin = null;
            }

            ScreenerManager.Instance.ContainersCache.OnContainerAdded -= ContainersCache_OnContainerAdded;
            ScreenerManager.Instance.ContainersCache.OnContainerRemoved -= ContainersCache_OnContainerRemoved;
        }

        public override void Localize()
        {
            base.Localize();

            expressionController.FixedHeaderLabel = loc._("Screener filters").ToUpper();
            autoScanButtonController.Tooltip = loc._("Autoscan");
            expressionController?.Localize();
        }

        /// <summary>
        /// Key presses are passed on to the embedded watchlist as well, so its table shortcuts keep
        /// working inside the panel.
        /// </summary>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            base.OnKeyDown(ev);
            screenerWatchlistPlugin?.OnKeyDown(ev);
        }

        /// <summary>
        /// A new watchlist is opened only when there is no saved watchlist ID to restore. The
        /// platform's callback embeds the new plugin, and EmbedScreenerWatchlistPlugin logs and
        /// returns if it gets null.
        /// </summary>
        protected override void OnPluginStateChanged()
        {
            base.OnPluginStateChanged();

            if (PluginState == PluginState.Initialized && string.IsNullOrEmpty(restoreScreenerWatchlistId))
            {
                TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = "ScreenerWatchlistPanel",
                    CreatePluginInitialInfo = new CreatePluginInitialInfo()
                    {
                        Bounds = new Rectangle(100, -3000, 165, 200)
                    },
                    CommandCallback = EmbedScreenerWatchlistPlugin
                });
            }
        }
        /// <summary>
        /// Keeps the watchlist as wide as the panel and measures the editor again. Nothing happens
        /// while a restore is pending or before a watchlist is attached.
        /// </summary>
        protected override void Window_Resize(Size newSize)
        {
            base.Window_Resize(newSize);

            if (string.IsNullOrEmpty(restoreScreenerWatchlistId) && screenerWatchlistPlugin != null)
            {
                screenerWatchlistPlugin.Window.Layout.Width = newSize.Width;
                UpdateExpressionControllerHeight();
            }
        }

        /// <summary>
        /// When a layout is copied with new plugin IDs, the pending watchlist ID is mapped to its
        /// new value. Otherwise the restore loop would look for the old plugin.
        /// </summary>
        public override void ReplaceGUID(Dictionary<string, string> guidMaps)
        {
            base.ReplaceGUID(guidMaps);

            if (!string.IsNullOrEmpty(restoreScreenerWatchlistId) && guidMaps.TryGetValue(restoreScreenerWatchlistId, out var newId))
            {
                restoreScreenerWatchlistId = newId;
            }
        }

        /// <summary>
        /// The getter combines the base settings, the watchlist's table settings, hidden connection
        /// and container state, the visible auto scan options and the watchlist ID. The container
        /// group carries its own connectionID, which is the key the setter files it under.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                if (screenerWatchlistPlugin != null)
                    settings.AddRange(screenerWatchlistPlugin.GetSharedPropertyValue("TableSettings") as IList<SettingItem>);

                settings.Add(new SettingItemString("SelectedConnectionID", SelectedConnectionId) { VisibilityMode = VisibilityMode.HiddenInInterface });
                if (expressionManager.ExpressionContainer != null)
                {
                    var expressionContainerSettings = expressionManager.ExpressionContainer.ToSettingItems();
                    expressionContainerSettings.Add(new SettingItemString("connectionID", SelectedConnectionId));

                    settings.Add(new SettingItemGroup("ExpressionContainer", expressionContainerSettings)
                    { VisibilityMode = VisibilityMode.HiddenInInterface }
                    );
                }

                var autoScanGroup = new SettingItemSeparatorGroup(loc._("Auto scan"), 10);
                // RefreshInterface on both items lets the delay field appear or disappear as soon
                // as the checkbox changes, through the visibility relation below.
                settings.Add(new SettingItemBoolean("IsAutoScanActive", IsAutoScanActive)
                {
                    Text = loc._("Use auto scan"),
                    SeparatorGroup = autoScanGroup,
                    ValueChangingBehavior = SettingItemValueChangingBehavior.RefreshInterface
                });
                settings.Add(new SettingItemInteger("AutoScanDelay", AutoScanDelayInSec)
                {
                    Text = loc._("Time delay, in sec"),
                    SeparatorGroup = autoScanGroup,
                    Relation = new SettingItemRelationVisibility("IsAutoScanActive", new object[] { true }),
                    ValueChangingBehavior = SettingItemValueChangingBehavior.RefreshInterface
                });

                string watchlistPanelId = null;
                if (screenerWatchlistPlugin != null)
                {
                    watchlistPanelId = screenerWatchlistPlugin.ID;
                }
                else if (!String.IsNullOrEmpty(restoreScreenerWatchlistId))
                {
                    watchlistPanelId = restoreScreenerWatchlistId;
                }
                settings.Add(new SettingItemString("screenerWatchlistID", watchlistPanelId) { VisibilityMode = VisibilityMode.HiddenInInterface });

                return settings;
            }
            // The setter writes the selectedConnectionId field and not the property, so restoring
            // settings starts no operand load by itself. The saved container is only placed in
            // containersCache until that connection's operands load. For example, a container
            // saved with connectionID "A" is applied the next time "A" is selected and its load
            // returns operands.
            set
            {
                base.Settings = value;

                var settings = new SettingsHolder(value);

                // The whole incoming list goes to the watchlist as its table settings, not only
                // the table part.
                if (screenerWatchlistPlugin != null)
                    screenerWatchlistPlugin.SetSharedPropertyValue("TableSettings", value);

                if (settings.TryGetValue(nameof(IsAutoScanActive), out SettingItem isvi))
                {
                    IsAutoScanActive = (bool)isvi.Value;
                }
                if (settings.TryGetValue("AutoScanDelay", out SettingItem asdis))
                {
                    AutoScanDelayInSec = (int)asdis.Value;
                }
                if (settings.TryGetValue("ScreenerWatchlistPanelSettings", out SettingItem spsItem))
                {
                    if (spsItem.Value is IList<SettingItem> spsItems)
                    {
                        screenerWatchlistSettings = spsItems;
                    }
                }
                if (settings.TryGetValue("SelectedConnectionID", out SettingItem sciItem) && sciItem.Value != null)
                {
                    selectedConnectionId = sciItem.Value.ToString();
                }
                if (settings.TryGetValue("ExpressionContainer", out SettingItem ecisItem))
                {
                    if (ecisItem is SettingItemGroup containerGroup && containerGroup.Value is IList<SettingItem> containerItems)
                    {
                        var container = containerItems.ToExpressionContainer();
                        var rqbId = string.Empty;

                        var rqbidI = containerItems.GetItemByName("connectionID");
                        if (rqbidI != null)
                        {
                            rqbId = rqbidI.Value?.ToString();
                        }

                        // A container with no connectionID, or an empty one, is ignored because
                        // there would be no key to store it under.
                        if (!string.IsNullOrEmpty(rqbId))
                        {
                            containersCache[rqbId] = container;
                        }
                    }
                }
                if (settings.TryGetValue("screenerWatchlistID", out SettingItem pi))
                {
                    restoreScreenerWatchlistId = (string)pi.Value;
                }
            }
        }

        /// <summary>
        /// Layout settings leave out the watchlist ID and embed the watchlist's own layout
        /// settings. The setter then finds no ID, so a new watchlist is opened and the saved
        /// settings are applied to it when it is embedded.
        /// </summary>
        public override IList<SettingItem> SettingsToLayout
        {
            get
            {
                var settings = new SettingsHolder(base.SettingsToLayout);
                settings.Remove("screenerWatchlistID");

                var panel = screenerWatchlistPlugin as Plugin;
                if (panel != null)
                {
                    settings.Add("ScreenerWatchlistPanelSettings", new SettingItemGroup("ScreenerWatchlistPanelSettings", panel.SettingsToLayout)
                    { VisibilityMode = VisibilityMode.HiddenInInterface });
                }

                return settings.Values.ToList();
            }
        }

        /// <summary>
        /// Duplicates follow the same rule as layouts: the ID is removed and the watchlist's
        /// duplicate settings are nested, so the copy gets its own watchlist and not the
        /// original's.
        /// </summary>
        protected override IList<SettingItem> FilterSettingsForDublicate(IList<SettingItem> settings)
        {
            settings = base.FilterSettingsForDublicate(settings);
            var settingsHolder = new SettingsHolder(settings);

            settingsHolder.Remove("screenerWatchlistID");

            var panel = screenerWatchlistPlugin as Plugin;
            if (panel != null)
            {
                settingsHolder.Add("ScreenerWatchlistPanelSettings", new SettingItemGroup("ScreenerWatchlistPanelSettings", panel.SettingsToDuplicate)
                { VisibilityMode = VisibilityMode.HiddenInInterface });
            }

            return settingsHolder.Values.ToList();
        }

        /// <summary>
        /// The watchlist is listed before the base panels, so templates save it together with this
        /// panel.
        /// </summary>
        public override List<IPlugin> GetPanelsForSaveTemplate()
        {
            List<IPlugin> panelsForSaveTemplate = new List<IPlugin>();

            if (screenerWatchlistPlugin != null)
            {
                panelsForSaveTemplate.Add(screenerWatchlistPlugin);
            }

            panelsForSaveTemplate.AddRange(base.GetPanelsForSaveTemplate());
            return panelsForSaveTemplate;
        }

        protected override ExporterData GetExportData()
        {
            // Export data comes only from the watchlist. Without one attached, null is returned.
            return screenerWatchlistPlugin?.GetSharedPropertyValue("ScreenerExportData") as ExporterData;
        }

        protected override List<AlertData> TableAlertsData
        {
            get
            {
                // Alert data is taken from the watchlist if it has any, then from the base class,
                // and finally from the hidden table. The setter stores the value on both this
                // panel and the watchlist.
                return screenerWatchlistPlugin?.GetSharedPropertyValue("ScreenerTableAlertsData") as List<AlertData>
                    ?? base.TableAlertsData
                    ?? fakeTable.GetAletrsData();
            }
            set
            {
                base.TableAlertsData = value;
                screenerWatchlistPlugin?.SetSharedPropertyValue("ScreenerTableAlertsData", value);
            }
        }

        private void ExpressionController_OnExpressionListRemoved(ExpressionContainerViewController sender)
        {
            UpdateExpressionControllerHeight();
        }

        private void ExpressionController_OnExpressionListAdded(ExpressionContainerViewController sender)
        {
            UpdateExpressionControllerHeight();
        }

        private void ExpressionController_OnExpressionItemRemoved(ExpressionContainerViewController sender)
        {
            UpdateExpressionControllerHeight();
            UpdateButtonsEnability();
        }

        /// <summary>
        /// Adding or removing a single condition can change whether a scan or a save is possible.
        /// Adding or removing a list changes only the layout height.
        /// </summary>
        private void ExpressionController_OnExpressionItemAdded(ExpressionContainerViewController sender)
        {
            UpdateExpressionControllerHeight();
            UpdateButtonsEnability();
        }

        private void ExpressionController_OnCollapseStateChanged(ExpressionContainerViewController sender)
        {
            UpdateExpressionControllerHeight();
        }

        /// <summary>
        /// Builds a context menu with one submenu per saved container in the shared cache, each
        /// with Apply, Rename and Delete. Each lambda captures its own container, so each action
        /// works on the entry it was built for.
        /// </summary>
        private void ExpressionController_OnImport(ExpressionContainerViewController sender)
        {
            var cms = new NativeContextMenu();
            cms.Items = new List<NativeMenuItem>();

            foreach (var container in ScreenerManager.Instance.ContainersCache.Cache)
            {
                cms.Items.Add(new NativeMenuItem
                {
                    Items = new List<NativeMenuItem>
                    {
                        new NativeMenuItem { Text = loc._("Apply"), Tag = container, Action = (NativeMenuItem i) => {
                            // The object returned by GetCopy is set on both the editor and the
                            // manager, so the two keep sharing one instance.
                            var factory = new ExpressionModelFactory(expressionManager);
                            var copy = factory.GetCopy(container);
                            expressionController.ExpressionContainer = copy;
                            expressionManager.ExpressionContainer = copy as ExpressionContainer;

                            UpdateButtonsEnability();
                            UpdateExpressionControllerHeight();
                        }},
                        new NativeMenuSeparator(),
                        new NativeMenuItem { Text = loc._("Rename"), Tag = container, Action = (NativeMenuItem i) => {
                            // Opens a rename dialog that does not accept an empty name. The cache
                            // is renamed from the container's current name to the new one only
                            // when the dialog calls back.
                            var cmd = new ApplicationCommandOpenPlugin()
                            {
                                Name = "RenamePlugin",
                                Marker = ID,
                                Parameters = new PluginParameters("PARAMETER", new Renamable()
                                {
                                    AllowEmptyName = false,
                                    Name = container.Name
                                })
                                    .Add("TITLE", loc._("Rename"))
                                    .Add("TEXT", loc._("Name"))
                                    .Add("CALLBACK", new Action<IRenamable>((n) => {
                            ScreenerManager.Instance.ContainersCache.RenameContainer(container.Name, n.Name);
                                    }))
                            };

                            TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(cmd);
                        } },
                        new NativeMenuItem { Text = loc._("Delete"), Tag = container,Action = (NativeMenuItem i) => {
                            // The container is removed by name only after a Yes answer. The
                            // cache's removal event then updates the buttons.
                            Application.Instance.Notifications.ShowConfirmation(string.Format(loc._("Are you sure you want to delete '{0}'?"), container.Name), res =>
                            {
                                if (res == MessageBoxResult.Yes)
                                {
                                    ScreenerManager.Instance.ContainersCache.RemoveContainer(container.Name);
                                }
                            });
                        }},
                    },
                    Text = container.Name
                });
            }

            ShowContextMenu(cms);
        }

        /// <summary>
        /// With an empty cache, a single naming dialog with the default name "New conditions" is
        /// shown. Otherwise a list dialog shows the existing names and the cache limit and lets the
        /// user save under a new name or replace an existing set. Every path stores what GetCopy
        /// returns for the editor's current container.
        /// </summary>
        private void ExpressionController_OnSave(ExpressionContainerViewController sender)
        {
            if(ScreenerManager.Instance.ContainersCache.HasItems == false)
            {
                var command = new ApplicationCommandOpenPlugin()
                {
                    Name = "RenamePlugin",
                    Marker = ID,
                    Parameters = new PluginParameters("PARAMETER", new Renamable()
                    {
                        AllowEmptyName = false,
                        Name = "New conditions"
                    })
                        .Add("TITLE", loc._("Create conditions set"))
                        .Add("TEXT", loc._("Name"))
                        .Add("CALLBACK", new Action<IRenamable>((n) =>
                        {
                            var factory = new ExpressionModelFactory(expressionManager);
                            var copy = factory.GetCopy(expressionController.ExpressionContainer);

                            ScreenerManager.Instance.ContainersCache.AddContainer(n.Name, copy);
                        }))
                };

                TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(command);

                return;
            }

            var cmd = new ApplicationCommandOpenPlugin()
            {
                Name = "ListItemsCreatorPlugin",
                Marker = ID,
                Parameters = new PluginParameters()
                    .Add("TITLE", loc._("Create conditions set"))
                    .Add("availableLists", ScreenerManager.Instance.ContainersCache.Cache.Select(c => c.Name))
                    .Add("maxListLimit", ScreenerManager.Instance.ContainersCache.MaxLimitItems)
                    .Add("defaultName", "New conditions")
                    .Add("OnSaveClick", new Action<string>((string newName) =>
                    {
                        var factory = new ExpressionModelFactory(expressionManager);
                        var copy = factory.GetCopy(expressionController.ExpressionContainer);

                        ScreenerManager.Instance.ContainersCache.AddContainer(newName, copy);
                    }))
                   .Add("OnReplaceClick", new Action<string>((string replaceName) =>
                   {
                       var factory = new ExpressionModelFactory(expressionManager);
                       var copy = factory.GetCopy(expressionController.ExpressionContainer);

                       ScreenerManager.Instance.ContainersCache.ReplaceContainer(replaceName, copy);
                   }))
            };

            TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(cmd);
        }

        private void ContainersCache_OnContainerRemoved(IExpressionContainer container)
        {
            UpdateButtonsEnability();
        }

        private void ContainersCache_OnContainerAdded(IExpressionContainer container)
        {
            UpdateButtonsEnability();
        }

        private void OnHeightChanged(string elementId, object args)
        {
            // Only ExpandoObject arguments are handled, since the height is read as a dynamic
            // property. Anything else is ignored. For example, a height of 120 gives a margin of
            // 150, which is applied to the watchlist on the window's thread.
            if ((args is System.Dynamic.ExpandoObject) == false) { return; }

            this.expressionControllerHeight = (Int32)((dynamic)args).height + 30;
            Window?.Invoke(OnLayoutUpdated);
        }

        /// <summary>
        /// A null selection clears the connection ID. RepopulateAvailableOperands then only cancels
        /// any pending load, and the run button is turned off.
        /// </summary>
        private void SelectConnectionController_ValueChanged(ViewController viewController)
        {
            SelectedConnectionId = (string)selectConnectionController.SelectedItem?.Value;
            UpdateButtonsEnability();
        }

        private void RunScanButtonController_Click(object sender, EventArgs e)
        {
            RunScanAsync();
        }

        private void AutoScanButtonController_Click(object sender, EventArgs e)
        {
            IsAutoScanActive = !IsAutoScanActive;
        }

        /// <summary>
        /// The editor is measured again 100 milliseconds after a window state change, on a
        /// background task.
        /// </summary>
        private void Window_WindowStateChanged()
        {
            Task.Factory.StartNew(() =>
            {
                Thread.Sleep(100);
                UpdateExpressionControllerHeight();
            });
        }

        // performed on Settings value change. When we have new connection selected
        private async void RepopulateAvailableOperands()
        {
            AbortPreviousLoadOperandsTask();
            var cancelToken = loadOperandsCts.Token;

            if (string.IsNullOrEmpty(SelectedConnectionId))
            {
                return;
            }

            // The run button stays off while operands load. UpdateButtonsEnability runs again
            // after the await, even when the load was cancelled or returned nothing.
            expressionController.NoDataMessage = loc._("Updating components...");
            runScanButtonController.Enabled = false;

            var operands = await ScreenerManager.Instance.LoadOperandsAsync(SelectedConnectionId, cancelToken);
            UpdateButtonsEnability();

            expressionController.NoDataMessage = string.Empty;

            // An empty operand list or a cancelled load leaves the current container and operand
            // list as they are.
            if (operands.Any() == false || cancelToken.IsCancellationRequested)
            {
                return;
            }

            expressionManager.RepopulateAvailableOperands(operands);
            expressionControllerContext.AvailableOperands = [.. expressionManager.AvaliableExpressionOperands];

            // set last container for concrket connection
            if (containersCache.ContainsKey(SelectedConnectionId))
            {
                var lastContainerForRqb = containersCache[SelectedConnectionId];
                var factory = new ExpressionModelFactory(expressionManager);
                var copy = factory.GetCopy(lastContainerForRqb);

                if (HasAnyExpression(copy) == false)
                {
                    copy = factory.CreateDefaultExpressionContainer();
                }

                expressionController.ExpressionContainer = copy;
                expressionManager.ExpressionContainer = copy as ExpressionContainer;

                containersCache.Remove(SelectedConnectionId);

                UpdateButtonsEnability();
                UpdateExpressionControllerHeight();
            }
            else if (expressionController.ExpressionContainer != null && HasAnyExpression(expressionController.ExpressionContainer))
            {
                // If we have current container with expressions than leave this container and update operands in it             
                var factory = new ExpressionModelFactory(expressionManager);
                var copy = factory.GetCopy(expressionController.ExpressionContainer);

                if (HasAnyExpression(copy) == false)
                {
                    copy = factory.CreateDefaultExpressionContainer();
                }

                expressionController.ExpressionContainer = copy;
                expressionManager.ExpressionContainer = copy as ExpressionContainer;

                UpdateButtonsEnability();
                UpdateExpressionControllerHeight();
            }
            else
            {
                // set default expression container for this connection
                var factory = new ExpressionModelFactory(expressionManager);
                var defaultContainer = factory.CreateDefaultExpressionContainer();

                expressionController.ExpressionContainer = defaultContainer;
                expressionManager.ExpressionContainer = defaultContainer;

                UpdateButtonsEnability();
                UpdateExpressionControllerHeight();
            }
        }

        /// <summary>
        /// Cancels whatever load is running and creates the source for the next one. The caller
        /// reads the token right after this call.
        /// </summary>
        private void AbortPreviousLoadOperandsTask()
        {
            loadOperandsCts?.Cancel();
            loadOperandsCts = new CancellationTokenSource();
        }

        private void AbortPreviousRunScanTask()
        {
            runScanCts?.Cancel();
            runScanCts = new CancellationTokenSource();
        }

        /// <summary>
        /// Attaches the watchlist as a child stretched along the bottom and hides its header. It
        /// then subscribes to its action and selection events, applies saved settings and alert
        /// data, and fills it. The editor height and title are updated last, so the watchlist sits
        /// below the editor. A null plugin is logged and leaves the current watchlist in place.
        /// </summary>
        private void EmbedScreenerWatchlistPlugin(IPlugin watchlistPlugin)
        {
            if (watchlistPlugin == null)
            {
                Core.Instance.Loggers.Log($"Fail to assign 'Screener watchlist' to {Title}");
                return;
            }

            screenerWatchlistPlugin = watchlistPlugin;

            Window.Invoke(() =>
            {
                Application.Instance.SendCommand(new ApplicationCommandSetParent()
                {
                    Plugin = screenerWatchlistPlugin,
                    Parent = this
                });

                screenerWatchlistPlugin.Window.Layout.HorizontalAlignment = NativeHorizontalAlignment.Stretch;
                screenerWatchlistPlugin.Window.Layout.VerticalAlignment = NativeVerticalAlignment.Bottom;
                screenerWatchlistPlugin.Window.Layout.Width = Window.RestoreBoundsNative.Width;
                screenerWatchlistPlugin.Window.Layout.Visible = IsScreenerWatchlistVisible;
                ((Plugin)screenerWatchlistPlugin).HeaderVisible = false;

                screenerWatchlistPlugin.SubscribeEvent("OnActionButtonClick", OnWatchlistActionButton_Click);
                screenerWatchlistPlugin.SubscribeEvent("SelectedSymbolChanged", OnWatchlistSelectedSymbolChanged);

                if (screenerWatchlistSettings != null)
                {
                    ((Plugin)screenerWatchlistPlugin).Settings = screenerWatchlistSettings;
                }

                if (base.TableAlertsData != null)
                {
                    screenerWatchlistPlugin?.SetSharedPropertyValue("ScreenerTableAlertsData", base.TableAlertsData); // update active alerts of watchlist
                }

                screenerWatchlistPlugin.Populate();
                screenerCustomTitle = screenerWatchlistPlugin?.GetSharedPropertyValue("ScreenerCustomTitle") as ICustomPluginTitle;

                UpdateExpressionControllerHeight();
                UpdateCustomTitle();
            });
        }

        /// <summary>
        /// Only the "ChartPanel" action with PluginParameters as its second argument is handled.
        /// The indicators used in the conditions are added to those parameters, so the chart
        /// receives them with the action.
        /// </summary>
        private void OnWatchlistActionButton_Click(IPlugin plugin, object[] args)
        {
            if (args.Length > 1)
            {
                if (args[0] is string actionId)
                {
                    if (args[1] is PluginParameters actionValue
                        && actionId == "ChartPanel")
                    {
                        var indicatorInfos = new Dictionary<IndicatorInfo, IList<SettingItem>>();
                        foreach (var list in expressionController.ExpressionContainer.ExpressionLists)
                        {
                            foreach (var exp in list.Expressions)
                            {
                                // add rule indicators to chart
                                if (exp.LeftOperand.OperandType == ExpressionOperandType.Indicator
                                    && exp is IBinaryExpression binExp)
                                {
                                    if (TryGetIndicatorInfo(exp.LeftOperand, out var leftIndInfo, out var leftIndSettings))
                                    {
                                        // An indicator used more than once is added only the
                                        // first time it is found.
                                        indicatorInfos.TryAdd(leftIndInfo, leftIndSettings);
                                    }
                                    if (TryGetIndicatorInfo(binExp.RightOperand, out var rightIndInfo, out var rightIndSettings))
                                    {
                                        indicatorInfos.TryAdd(rightIndInfo, rightIndSettings);
                                    }
                                }
                            }
                        }

                        if (indicatorInfos.Count > 0)
                        {
                            actionValue.Add("AddIndicators", indicatorInfos);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The selected watchlist symbol is published to linked panels with symbol scope. Empty
        /// arguments, or arguments that are not a Symbol, are ignored.
        /// </summary>
        private void OnWatchlistSelectedSymbolChanged(IPlugin plugin, object[] args)
        {
            if (args != null &&
                args.Any() &&
                args[0] is Symbol symbol)
            {
                this.PublishLinking(LinkingScope.Symbol, symbol);
            }
        }

        /// <summary>
        /// Finds the indicator whose name matches the operand title, ignoring case. It copies that
        /// indicator's settings, leaving out any whose name contains ScriptKey, and overlays the
        /// operand's values by setting name. Returns false, with null settings, when no indicator
        /// has that name.
        /// </summary>
        private bool TryGetIndicatorInfo(IExpressionOperand operand, out IndicatorInfo indicatorInfo, out IList<SettingItem> indicatorSettings)
        {
            indicatorInfo = Core.Instance.Indicators.All.FirstOrDefault(i => i.Name.Equals(operand.Title, StringComparison.InvariantCultureIgnoreCase));
            var status = indicatorInfo != null;

            indicatorSettings = null;
            if (status)
            {
                indicatorSettings = indicatorInfo.Settings
                    .Where(si => !si.Name.Contains("ScriptKey", StringComparison.InvariantCultureIgnoreCase))
                    .Select(si => si.GetCopy())
                    .ToList();

                foreach (var setting in operand.Settings)
                {
                    var indicatorSetting = indicatorSettings.GetItemByName(setting.Name);
                    if (indicatorSetting != null)
                    {
                        // Selector values are matched by their item text and not by object, so the
                        // chosen item comes from the indicator's own list. If no item has that
                        // text, the copied default stays.
                        if (indicatorSetting is SettingItemSelectorLocalized selectorSetting
                            && setting.Value is SelectItem selectItem)
                        {
                            var newSelectItem = selectorSetting.Items.FirstOrDefault(s => s.Text.Equals(selectItem.Text));
                            if (newSelectItem != null)
                            {
                                indicatorSetting.Value = newSelectItem;
                            }
                        }
                        else
                        {
                            indicatorSetting.Value = setting.Value;
                        }
                    }
                }
            }

            return status;
        }

        /// <summary>
        /// Runs a script that reads the editor's rendered height and calls the OnHeightChanged hook
        /// installed in Initialize. The height comes back through OnHeightChanged and then
        /// OnLayoutUpdated.
        /// </summary>
        private void UpdateExpressionControllerHeight()
        {
            Window?.Browser?.UpdateHtml("", HtmlAction.Script, $@" var element = document.getElementById(""conditionContainer"");
                   element.OnHeightChanged({{ height: element.offsetHeight}});");
        }

        /// <summary>
        /// Stops before any scan unless one of the listed licence rules exists. LastScanDateTime is
        /// still stamped in that case, so an auto scan waits a full delay before it shows the
        /// licence error again.
        /// </summary>
        private async void RunScanAsync(bool hiddenUpdate = false)
        {
            if ((Core.Instance.Licences.GetLicenceRuleItem("PREMIUM_PACKAGE")
                ?? Core.Instance.Licences.GetLicenceRuleItem("CRYPTO_PACKAGE")
                ?? Core.Instance.Licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE")
                ?? Core.Instance.Licences.GetLicenceRuleItem("BASIC_PACKAGE")
                ?? Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE")) == null)
            {
                Core.Instance.Licences.OnLicenceCheckError("Your license doesn't allow using 'Screener' panel.", string.Empty);
                LastScanDateTime = Core.Instance.TimeUtils.DateTimeUtcNow; // to avoid displaying of error popup in auto scan more than one time
                return;
            }

            // Wait blocks further auto scans until the response arrives, and the run button stays
            // off until UpdateButtonsEnability runs after the await.
            RunScanStatus = ScreenerRunScanStatus.Wait;
            runScanButtonController.Enabled = false;

            AbortPreviousRunScanTask();
            var cancelToken = runScanCts.Token;

            currentStatusController.Text = "Wait scan response...";
            // A manual scan clears the table at once and adds results without clearing. A hidden
            // auto scan keeps the old rows until results arrive and then asks the watchlist to
            // clear the table.
            if (!hiddenUpdate)
            {
                screenerWatchlistPlugin?.Populate(new PluginParameters().Add("ClearTable", true));
            }

            // Progress text from the scan is shown in the status label, which is emptied once the
            // scan returns.
            var progress = new Progress<string>();
            progress.ProgressChanged += (object sender, string e) =>
            {
                currentStatusController.Text = e;
            };

            var runScanResponce = await ScreenerManager.Instance.RunScanAsync(expressionManager.ExpressionContainer, SelectedConnectionId, (int)resultsLimitNumericViewController.Value, cancelToken, progress);

            currentStatusController.Text = string.Empty;

            UpdateButtonsEnability();

            // Results are shown only on success and only if no newer scan has replaced this one.
            // The time stamp and the status are updated in every case.
            if (runScanResponce.Type == RunScanResponceType.Success && cancelToken.IsCancellationRequested == false)
            {
                var parameters = new PluginParameters()
                    .Add("PARAMETER", runScanResponce.Symbols.ToArray())
                    .Add("ClearTable", hiddenUpdate);

                if (runScanResponce.OperandValues != null)
                {
                    parameters.Add("OperandNames", runScanResponce.OperandValues.OperandNames.ToArray());
                    parameters.Add("OperandValuesBySymbolId", runScanResponce.OperandValues.OperandValuesBySymbol);
                }

                screenerWatchlistPlugin?.Populate(parameters);

                if (!string.IsNullOrEmpty(runScanResponce.ConfirmationMessage))
                {
                    Application.Instance.Notifications.ShowError(runScanResponce.ConfirmationMessage);
                }
            }

            LastScanDateTime = Core.Instance.TimeUtils.DateTimeUtcNow;
            RunScanStatus = runScanResponce.ToRunScanStatus();
        }

        /// <summary>
        /// A scan needs a connection and at least one condition. Saving needs at least one
        /// condition and room in the cache, and importing needs at least one saved set.
        /// </summary>
        private void UpdateButtonsEnability()
        {
            var hasAnyExpression = HasAnyExpression(expressionManager.ExpressionContainer);

            runScanButtonController.Enabled = !string.IsNullOrEmpty(SelectedConnectionId) && hasAnyExpression;
            expressionController.EnableSaveButton = ScreenerManager.Instance.ContainersCache.AllowToAddItems && hasAnyExpression;
            expressionController.EnableImportButton = ScreenerManager.Instance.ContainersCache.HasItems;
        }

        /// <summary>
        /// True only when some list holds at least one expression. A null container, null lists or
        /// only empty lists give false. For example, one empty list plus one list with one
        /// condition gives true.
        /// </summary>
        private bool HasAnyExpression(IExpressionContainer container)
        {
            return container?.ExpressionLists?.Any(list => list?.Expressions?.Any() == true) == true;
        }

        /// <summary>
        /// The custom title from the watchlist is shown only outside the no-data state.
        /// </summary>
        private void UpdateCustomTitle()
        {
            CustomPluginTitle = NoDataState ? null : screenerCustomTitle;
            UpdateTitle();
        }

        /// <summary>
        /// Linking state and its change event are taken from the service registered in Initialize.
        /// </summary>
        public LinkingState LinkingState => GetService<LinkingPluginService>().LinkingState;

        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => GetService<LinkingPluginService>().LinkingStateChanged += value;
            remove => GetService<LinkingPluginService>().LinkingStateChanged -= value;
        }
    }
}
