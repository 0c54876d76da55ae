/*
 * Hosts an options workspace for one non-option underlier. It combines an option desk, a payoff
 * analyzer chart and a volatility smile chart, with embedded orders and positions panels behind a
 * tab strip. A symbol chosen through the toolbar, linking or Populate goes through the
 * CurrentSymbol setter. The setter re-subscribes to quotes and calls ReloadSerriesForUnderlier.
 * That method queues a series job on derivativesLoadProcessor, and the job ends by calling
 * ReloadDerivativesInfo, which queues a strike job that fills the desk and the smile. Quote and
 * position events only raise flags, and OnAsyncTimer consumes them to redraw. Initialize must run
 * before symbols or settings are applied, because most members dereference the renderers it
 * creates.
 */
using OptionAnalyticsPanel.AdditionalScreens;
using OptionAnalyticsPanel.Business;
using OptionAnalyticsPanel.InnerRenderers;
using OptionAnalyticsPanel.Renderers;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Level1Bar;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace OptionAnalyticsPanel;
public sealed class OptionAnalyticsPanel : Plugin, ILinkable, ICurrentSymbol
{
    private PriceModel pricingModel;
    private Symbol currentSymbol;
    private double interestRatePercent;
    private OptionPriceType iVCalculationPrice;
    /// <summary>
    /// True while the queued series job runs. ReloadDerivativesInfo returns early while it is set,
    /// because the series job queues its own full strike reload once it clears the flag.
    /// </summary>
    private bool loadingSeriesNow;
    private ToolBarRendererSymbolItem symbolToolbarItem;
    private ToolBarRendererAccountItem accountToolbarItem;
    private ToolbarRendererComboBoxItem optionChainExchange;
    private ToolBarRendererButtonItem optionPanelModeButtonItem;
    private ToolBarRendererLabelItem processingTextToolbarItem;
    private ToolBarRenderer mainPluginToolBarRenderer;
    private Level1BarManager level1BarManager;
    private GroupPanelTabsRenderer tabsToolBarRenderer;
    private IOptionAnalyticsDesk verticalDeskRenederer;
    private AnalyticsRenderer analyticsRenderer;
    private VolatilitySmileRenderer volatilitySmileRenderer;
    private OptionAnalyticsProcessor processor;
    private PaperRequestManager requestManager;
    private IPlugin ordersPanel;
    private OptionAnalyticsPositionsPanel positionsPanel;
    private IList<SettingItem> positionsPanelSettings;
    private IList<SettingItem> ordersPanelSettings;
    private string processingText;
    /// <summary>
    /// Lowest and highest strike over every strike loaded for the selected series, not only the
    /// displayed ones. They are passed to the charts, and a change in either one makes the charts
    /// rebuild their strike axis.
    /// </summary>
    private double currentSymbolMinStrike;
    private double currentSymbolMaxStrike;
    /// <summary>
    /// Last underlier price used to colour the at-the-money row. NaN compares unequal to every
    /// price, so resetting to NaN after a strike load makes the next timer tick recolour the desk.
    /// </summary>
    private double prevAtm = double.NaN;
    /// <summary>
    /// Midpoint of the first and last strike in the list most recently given to
    /// FilterStrikesByCount. GetATMPrice falls back to it when the underlier has no market price.
    /// </summary>
    private double fixForATM;
    private INativeControl horizontalSplitter;
    private INativeControl verticalSplitter;
    private INativeControl verticalSplitter2;
    private NativeMenuItem rolloverMenuItem;
    /// <summary>
    /// Default row and column weight ratios for the desk area. ReinitializeGridStructure multiplies
    /// them by its base weight of 100.
    /// </summary>
    private const double HKOEF_SPLITTER_DEFAULT = 2.3;
    private const double VKOEF_SPLITTER_DEFAULT = 1.0;
    private const string OPTION_DESK_SETTING_GROUP = "Option desk";
    private const string LEVEL1_BAR_SETTING_GROUP = "Level1 bar";
    private const int BOTTOM_TABLE_HEIGHT_PX = 250;
    private const int LEVEL1_TOOLBAR_HEIGHT_PX = 45;
    private const int TABS_TOOLBAR_HEIGHT_PX = 22;
    /// <summary>
    /// Unexpired series for the current underlier across all exchanges.
    /// OptionChainExchange_ValueChanged narrows it to the chosen exchange before handing it to the
    /// renderers.
    /// </summary>
    private IList<OptionSerie> serriesForCurrentSymbol;
    /// <summary>
    /// Runs the queued series and strike jobs off the UI thread. Every reload goes through Push, so
    /// the load methods are called from its worker rather than from the caller.
    /// </summary>
    private ActionBufferedProcessor derivativesLoadProcessor;
    /// <summary>
    /// Separate sources for the series job and the strike job. A new series load cancels both,
    /// while a new strike load cancels only the strike source.
    /// </summary>
    private CancellationTokenSource loadSerriesCancellationTokenSource;
    private CancellationTokenSource loadStrikesCancellationTokenSource;
    /// <summary>
    /// Counts timer ticks so that the max volume and open interest highlighting is recomputed on
    /// every second tick instead of every tick.
    /// </summary>
    private int colorMaxVolumeCount = 0;
    /// <summary>
    /// Set by position events, symbol changes and strike loads, then cleared by OnAsyncTimer after
    /// it asks the desk to refresh real positions once.
    /// </summary>
    private bool needUpdateeRealPositionsInfo = false;
    /// <summary>
    /// Set by quote events and calculation setting changes. OnAsyncTimer turns it into one chart
    /// redraw per tick, however many quotes arrived.
    /// </summary>
    private bool needUpdateChart = false;
    private bool needResetVolatilitySmileChart = false;
    /// <summary>
    /// Backed by the enability toggler of the AutoCenterPeriod setting. When enabled, the timer
    /// re-centres the strikes every autocenterPeriod minutes through a partial reload.
    /// </summary>
    private bool useAutocenter = true;
    private int autocenterPeriod = 1;
    private readonly Timer derivativesInfoUpdateTimer;

    /// <summary>
    /// Registers the plugin with the platform: its name, title, group and short name, an offscreen
    /// browser window, manual creation permission and saving of symbol and account to templates.
    /// </summary>
    public static PluginInfo GetInfo()
    {
        return new PluginInfo()
        {
            Name = "OptionAnalyticsPanel",
            Title = loc.key("Option analytics"),
            Group = PluginGroup.Derivatives,
            ShortName = "OAn",
            SortIndex = 10,
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
            {
                BrowserUsageType = BrowserUsageType.Offscreen,
            },
            CustomProperties = new Dictionary<string, object>() { { "ALLOW_MANUAL_CREATION", true } },
            AllowSaveSymbolAndAccountToTemplate = true,
        };
    }

    public static List<TradingPlatform.PresentationLayer.Plugins.Hotkeys.Hotkey> Hotkeys { get; } =
        new List<TradingPlatform.PresentationLayer.Plugins.Hotkeys.Hotkey>() { OptionAnalyticsHotkey.ShowOptionDeskHotkey(), OptionAnalyticsHotkey.ShowAnalyzerHotkey(), OptionAnalyticsHotkey.ShowDeskWithAnalyzerHotkey() };

    /// <summary>
    /// Shared by every instance of this panel. The CurrentSymbol setter stores the outgoing
    /// symbol's SettingsForSymbol here and re-applies the cached entry when that symbol is chosen
    /// again. In practice this carries only the interest rate.
    /// </summary>
    public static Dictionary<Symbol, IList<SettingItem>> SettingsForSymbolCache { get; set; } = new Dictionary<Symbol, IList<SettingItem>>();

    /// <summary>
    /// Application-wide settings. The getter reports the static confirmation flag and the setter
    /// reads back the item of the same name; other items in the list are ignored.
    /// </summary>
    public static IList<SettingItem> GeneralSettings
    {
        get
        {
            return new List<SettingItem>()
            {
                new SettingItemBoolean("ShowConfirmationOnClosePanel", ShowConfirmationOnClosePanel)
                {
                    VisibilityMode = VisibilityMode.UserModeOnly,
                },
            };
        }

        set
        {
            SettingsHolder settingsHolder = new SettingsHolder(value);
            if (settingsHolder.TryGetValue("ShowConfirmationOnClosePanel", out SettingItem item))
            {
                ShowConfirmationOnClosePanel = (bool)item.Value;
            }
        }
    }

    private static bool ShowConfirmationOnClosePanel { get; set; }

    /// <summary>
    /// Setting a model fans it out to the desk and the processor when they exist. Initialize
    /// assigns the model before creating the desk and then hands it to the desk explicitly.
    /// </summary>
    private PriceModel PricingModel
    {
        get => this.pricingModel;
        set
        {
            this.pricingModel = value;
            if ((this.verticalDeskRenederer != null))
            {
                this.verticalDeskRenederer.PricingModel = value;
            }
            if ((this.processor != null))
            {
                this.processor.PricingModel = value;
            }
        }
    }

    public override Symbol CurrentSymbol
    {
        get => this.currentSymbol;

        set
        {
            // Re-assigning the same instance, or choosing an option contract, changes nothing.
            // This check also ends the round trip through the symbol toolbar item, whose
            // ValueChanged handler sets this property again. A null value passes the check and
            // clears the panel.
            if (ReferenceEquals(this.currentSymbol, value) || value?.SymbolType == SymbolType.Option)
            {
                return;
            }

            // The outgoing symbol's per-symbol settings are cached before the switch so they can
            // be restored if the user comes back to it.
            if (this.currentSymbol != null)
            {
                OptionAnalyticsPanel.SettingsForSymbolCache[this.currentSymbol] = this.SettingsForSymbol;
            }
            // Unsubscribe reads CurrentSymbol, so it must run while the field still holds the old
            // symbol.
            this.Unsubscribe();

            this.currentSymbol = value;
            this.Subscribe();

            if ((this.symbolToolbarItem != null) && (this.symbolToolbarItem.CurrentSymbol != value))
            {
                this.symbolToolbarItem.CurrentSymbol = value;
            }

            if (this.currentSymbol != null)
            {
                // The per-connection rule value lets the desk and the smile adjust their strike
                // counts before any strikes for the new symbol are loaded.
                int strikesCount = Core.Instance.RulesManager.GetIntValue("DEFAULT_SHOW_STRIKES_COUNT", currentSymbol.ConnectionId);
                var vertTtableStrikeValidated = false;
                if (this.verticalDeskRenederer != null && currentSymbol != null)
                {
                    this.verticalDeskRenederer.ValidateStrikesCount(strikesCount);
                }

                var smileStrikeValidated = false;
                if (this.volatilitySmileRenderer != null && this.currentSymbol != null)
                {
                    this.volatilitySmileRenderer.ValidateStrikesCount(strikesCount);
                }

                // The cached list is applied through the full Settings setter, so every item it
                // contains, not just the interest rate, goes through that setter's logic.
                if (OptionAnalyticsPanel.SettingsForSymbolCache.TryGetValue(this.currentSymbol, out IList<SettingItem> settings))
                {
                    this.Settings = settings;
                }
            }

            if (this.level1BarManager != null)
            {
                this.level1BarManager.Symbol = value;
            }

            if ((this.processor != null))
            {
                this.processor.ActiveSymbol = value;
            }

            // Groups are cleared on the processor and the series are reloaded for the new symbol.
            // The reload runs asynchronously, so the desk shows its Loading state until the queued
            // jobs finish.
            this.processor?.ClearGrops();
            this.ReloadSerriesForUnderlier();

            this.needUpdateeRealPositionsInfo = true;
        }
    }

    public override Account CurrentAccount
    {
        // The account lives in the toolbar item. Before InitializeToolBars has run, reads return
        // null and writes are dropped.
        get => this.accountToolbarItem?.SelectedAccount;

        set
        {
            if ((this.accountToolbarItem == null))
            {
                return;
            }

            this.accountToolbarItem.SelectedAccount = value;
        }
    }

    /// <summary>
    /// Kept as a percent for the settings UI but passed on as a fraction, so 5 becomes 0.05 for the
    /// desk, the processor and the chart data.
    /// </summary>
    private double InterestRatePercent
    {
        get => this.interestRatePercent;

        set
        {
            this.interestRatePercent = value;
            if ((this.verticalDeskRenederer != null))
            {
                this.verticalDeskRenederer.InterestRatePercent = value / 100.0;
            }
            if ((this.processor != null))
            {
                this.processor.InterestRatePercent = value / 100.0;
            }
            this.needUpdateChart = true;
        }
    }

    private OptionPriceType IVCalculationPrice
    {
        get => this.iVCalculationPrice;

        set
        {
            this.iVCalculationPrice = value;
            if ((this.verticalDeskRenederer != null))
            {
                this.verticalDeskRenederer.IVCalculationPrice = value;
            }
            if ((this.processor != null))
            {
                this.processor.IVCalculationPrice = value;
            }
            this.needUpdateChart = true;
        }
    }

    /// <summary>
    /// Needs level1BarManager, which InitializeToolBars creates. Changing visibility changes the
    /// top margin, so the layout is recalculated on the window thread.
    /// </summary>
    private bool Level1panelVisible
    {
        get
        {
            return this.level1BarManager.Visible;
        }

        set
        {
            this.level1BarManager.Visible = value;
            this.Window.Invoke(this.OnLayoutUpdated);
        }
    }

    /// <summary>
    /// Maps to a static flag, so every instance of this panel shares one confirmation setting.
    /// </summary>
    public override bool UseCloseConfirmation
    {
        get => OptionAnalyticsPanel.ShowConfirmationOnClosePanel;
        set => OptionAnalyticsPanel.ShowConfirmationOnClosePanel = value;
    }

    protected override ToolBarRenderer TopToolBar => this.mainPluginToolBarRenderer;

    internal OptionAnalyticsModeSelector ModeSelector { get; private set; }

    /// <summary>
    /// Written from the load jobs. Marking the toolbar background dirty makes the new text appear
    /// on the next toolbar repaint.
    /// </summary>
    public string ProcessingText
    {
        get => this.processingText;
        set
        {
            this.processingText = value;
            if ((this.processingTextToolbarItem != null))
            {
                this.processingTextToolbarItem.Text = value;
                this.mainPluginToolBarRenderer?.BGisDirty();
            }
        }
    }

    /// <summary>
    /// ID of an embedded orders panel saved in a workspace or template. While it is non-empty,
    /// OnAsyncTimerEmbedded keeps looking that panel up to re-attach it, and CreateOrdersPanel does
    /// not open a new one.
    /// </summary>
    private string OrdersPanelRestoreId { get; set; }

    private string PositionsPanelRestoreId { get; set; }

    public OptionAnalyticsPanel() : base()
    {
        // The timer starts with an infinite due time, so it does not fire until
        // SetupDerivativesInfoUpdateTimer gives it the configured period in minutes.
        this.derivativesInfoUpdateTimer = new Timer(this.DerivativesInfoUpdateTimer_Tick, null, Timeout.InfiniteTimeSpan, TimeSpan.FromMinutes(this.autocenterPeriod));
        this.SetupDerivativesInfoUpdateTimer();
    }

    /// <summary>
    /// Any added, modified or removed paper request forces the analyzer to rebuild with new strike
    /// bounds and positions.
    /// </summary>
    private void Processor_OnRequestChanges(PaperModifyRequest obj)
    {
        this.analyticsRenderer.UpdateChartData(true, true);
    }


    private void Processor_OnSelectedChanges()
    {
        this.analyticsRenderer.UpdateChartData(true, true);
    }

    /// <summary>
    /// Mode changes can arrive from the mode popup, so the visibility changes and the relayout run
    /// on the window thread. The desk is resized last, after the layout has given it its new cell.
    /// </summary>
    private void ModeSelector_OnModeChanged()
    {
        this.Window.Invoke(() =>
        {
            verticalDeskRenederer.Visible = ModeSelector.IsOptionsDeskVisible;
            analyticsRenderer.Visible = ModeSelector.IsAnalyzerVisible;
            volatilitySmileRenderer.Visible = ModeSelector.IsVolatitilySmileVisible;

            OnLayoutUpdated();
            CorrectVerticalDeskSize();
        });
    }

    /// <summary>
    /// A changed strike count on the desk or the smile needs a full reload, because the filtered
    /// strike window around the at-the-money price changes width.
    /// </summary>
    private void VerticalDeskRenederer_OnStrikesCountChanged()
    {
        ReloadDerivativesInfo(true);
    }

    private void VerticalDeskRenederer_OnSelectedSeriesChanged()
    {
        this.ReloadDerivativesInfo(true);
    }

    private void VerticalDeskRenederer_OnDoDragDrop(object[] obj)
    {
        this.DoDragDrop(obj);
    }

    /// <summary>
    /// Defaults are filled in only when base.Populate left the panel populated. The first allowed
    /// symbol is taken when none is set, and the account falls back to the symbol's default
    /// account, then to the first account.
    /// </summary>
    public override void Populate(PluginParameters args = null)
    {
        base.Populate(args);
        if (this.PluginState != PluginState.Populated && this.PluginState != PluginState.PopulatedFromWorkspace)
        {
            return;
        }
        if (CurrentSymbol == null)
        {
            CurrentSymbol = Core.Instance.Symbols.FirstOrDefault(symbol => IsAllowedSymbol(symbol));
        }

        if (CurrentAccount == null)
        {
            this.accountToolbarItem.SelectedAccount = CurrentSymbol?.GetDefaultAccount() ?? Core.Instance.Accounts.FirstOrDefault();
        }
    }

    /// <summary>
    /// The update timer is disposed and the load processor stopped first, so queued reloads no
    /// longer reach the renderers that are disposed below. Every event wired up in Initialize and
    /// on embedding is detached before the renderers are disposed.
    /// </summary>
    public override void Dispose()
    {
        Core.Instance.PositionAdded -= Instance_PositionsChanged;
        Core.Instance.PositionRemoved -= Instance_PositionsChanged;

        this.derivativesInfoUpdateTimer?.Dispose();
        this.derivativesLoadProcessor.Stop();
        this.loadStrikesCancellationTokenSource?.Cancel();
        this.Unsubscribe();
        if (this.verticalDeskRenederer != null)
        {
            this.verticalDeskRenederer.OnShowContextMenu -= ShowContextMenu;
            this.verticalDeskRenederer.HeaderContextMenuReady -= this.ShowHeaderContextMenu;
            this.verticalDeskRenederer.OnSelectedSeriesChanged -= this.VerticalDeskRenederer_OnSelectedSeriesChanged;
            this.verticalDeskRenederer.OnStrikesCountChanged -= this.VerticalDeskRenederer_OnStrikesCountChanged;
            this.verticalDeskRenederer.OnDoDragDrop -= this.VerticalDeskRenederer_OnDoDragDrop;
            this.verticalDeskRenederer.OnSelectedStrikeChanged -= this.VerticalDeskRenederer_OnSelectedStrikeChanged;
            this.verticalDeskRenederer.Dispose();
        }

        if (this.volatilitySmileRenderer != null)
        {
            this.volatilitySmileRenderer.OnSelectedSeriesChanged -= this.VerticalDeskRenederer_OnSelectedSeriesChanged;
            this.volatilitySmileRenderer.OnStrikesCountChanged -= this.VerticalDeskRenederer_OnStrikesCountChanged;
            this.volatilitySmileRenderer.Dispose();
        }

        if (this.analyticsRenderer != null)
        {
            this.analyticsRenderer.RequestChartCalculationsData -= this.AnalyticsRenderer_RequestChartCalculationsData;
            this.analyticsRenderer.Dispose();
        }

        if (this.symbolToolbarItem != null)
        {
            this.symbolToolbarItem.ValueChanged -= this.SymbolToolbarItem_ValueChanged;
            this.symbolToolbarItem.OnDoDragDrop -= SymbolController_OnDoDragDrop;
        }

        this.level1BarManager?.Dispose();
        if (this.positionsPanel != null)
        {
            this.positionsPanel.OnTitleChanged -= this.Plugin_OnTitleChanged;
            this.positionsPanel.positionsTable.HeaderContextMenuReady -= this.ShowHeaderContextMenu;
        }

        this.tabsToolBarRenderer?.Dispose();
        this.mainPluginToolBarRenderer?.Dispose();

        if (this.ordersPanel != null)
        {
            ((Plugin)this.ordersPanel).OnTitleChanged -= this.Plugin_OnTitleChanged;
        }
        base.Dispose();
    }

    /// <summary>
    /// The window grid has four rows and five columns. The main toolbar, the level1 bar and the tab
    /// strip span all five columns. Row 1 holds the desk, analyzer and smile in the positions
    /// ModeSelector assigns, and row 3 holds the embedded panels.
    /// </summary>
    protected override void OnLayoutUpdated()
    {
        base.OnLayoutUpdated();
        try
        {
            // The toolbar takes 30 px when shown. The level1 bar height is added only when the bar
            // is visible, so hiding it moves everything below it up.
            var toolbarHeight = this.ShowToolBar ? 30 : 0;
            var level1barHeight = this.level1BarManager.Visible ? this.level1BarManager.PanelHeight : 0;
            this.NonClientMargin
                .AddTop(toolbarHeight + level1barHeight)
                .Bottom = 274;

            if (this.CaptionRenderer != null)
            {
                this.CaptionRenderer.Layout.ColumnSpan = 5;
            }

            // Column splitters appear only between visible panels: the first one when at least two
            // panels are active, the second one only when all three are.
            if (verticalSplitter != null)
            {
                verticalSplitter.Layout.Visible = ModeSelector.ActivePanelsCount >= 2;
            }

            if (verticalSplitter2 != null)
            {
                verticalSplitter2.Layout.Visible = ModeSelector.IsAllPanelsActive;
            }

            if (this.mainPluginToolBarRenderer != null)
            {
                this.mainPluginToolBarRenderer.Layout.Margin = this.NonClientMargin;
                this.mainPluginToolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.mainPluginToolBarRenderer.Layout.Height = toolbarHeight;
                this.mainPluginToolBarRenderer.Layout.ColumnSpan = 5;
            }

            // The level1 bar is placed immediately under the main toolbar, with 3 px side margins,
            // across all columns.
            this.level1BarManager?.OnLayoutUpdated(
                new NativeThickness(3, this.NonClientMargin.AddTop(toolbarHeight).Top, 3, 0),
                5,
                level1barHeight
                );

            // Hidden renderers keep their previous layout; only the ones the mode selector shows
            // are given a position.
            if (this.verticalDeskRenederer != null && this.ModeSelector.IsOptionsDeskVisible)
            {
                this.verticalDeskRenederer.OnLayoutUpdated(ModeSelector.OptionsDeskPosition);
            }

            if (this.analyticsRenderer != null && this.ModeSelector.IsAnalyzerVisible)
            {
                this.analyticsRenderer.OnLayoutUpdated(ModeSelector.AnalyzerPosition);
            }

            if (this.volatilitySmileRenderer != null && this.ModeSelector.IsVolatitilySmileVisible)
            {
                this.volatilitySmileRenderer.OnLayoutUpdated(ModeSelector.VolatitilySmilePosition);
            }

            // The tab strip sits at the top of row 3. The orders and positions windows share that
            // row, and their top margin equals the strip height so the tabs stay uncovered. Only
            // the selected tab's window is visible.
            if (this.tabsToolBarRenderer != null)
            {
                this.NonClientMargin
                    .AddTop(toolbarHeight + level1barHeight)
                    .Bottom = OptionAnalyticsPanel.BOTTOM_TABLE_HEIGHT_PX;

                this.tabsToolBarRenderer.Layout.Margin = new NativeThickness(3, 3, 3, 0);
                this.tabsToolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.tabsToolBarRenderer.Layout.Height = OptionAnalyticsPanel.TABS_TOOLBAR_HEIGHT_PX;
                this.tabsToolBarRenderer.Layout.ColumnSpan = 5;
                this.tabsToolBarRenderer.Layout.Row = 3;
            }

            if (this.ordersPanel != null && this.ordersPanel.Window != null && this.ordersPanel.Window.Layout != null)
            {
                this.ordersPanel.Window.Layout.Margin = new NativeThickness(3, OptionAnalyticsPanel.TABS_TOOLBAR_HEIGHT_PX, 3, 3);
                this.ordersPanel.Window.Layout.ColumnSpan = 5;
                this.ordersPanel.Window.Layout.Row = 3;
            }

            if (this.positionsPanel != null && this.positionsPanel.Window != null && this.positionsPanel.Window.Layout != null)
            {
                this.positionsPanel.Window.Layout.Margin = new NativeThickness(3, OptionAnalyticsPanel.TABS_TOOLBAR_HEIGHT_PX, 3, 3);
                this.positionsPanel.Window.Layout.ColumnSpan = 5;
                this.positionsPanel.Window.Layout.Row = 3;
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
    }

    public override Size DefaultSize => new(this.UnitSize.Width * 2, this.UnitSize.Height * 3);

    /// <summary>
    /// rolloverMenuItem is dereferenced without a null check, so this must not run before
    /// Initialize.
    /// </summary>
    public override void Localize()
    {
        base.Localize();
        this.level1BarManager?.Localize();
        this.verticalDeskRenederer?.Localize();
        this.analyticsRenderer?.Localize();
        this.volatilitySmileRenderer?.Localize();

        if (optionPanelModeButtonItem != null)
        {
            optionPanelModeButtonItem.Text = loc._("Mode").ToUpper();
        }

        this.rolloverMenuItem.Text = loc._("Rollover");
    }

    /// <summary>
    /// Builds the whole persisted state. It includes the panel's own items, every renderer's group,
    /// the embedded panels' settings, their restore IDs and the splitter ratios, all read back by
    /// the setter below.
    /// </summary>
    public override IList<SettingItem> Settings
    {
        get
        {
            // Общие настройки
            IList<SettingItem> settings = base.Settings;
            // The toggler's Enabled state persists useAutocenter and the value persists the
            // period. A minimum of 1 keeps the timer period above zero.
            settings.Add(new SettingItemInteger("AutoCenterPeriod", this.autocenterPeriod, 30)
            {
                Text = loc._("Auto-Center Every (Minutes)"),
                UseEnabilityToggler = true,
                Enabled = this.useAutocenter,
                Minimum = 1,
            });
            settings.Add(new SettingItemBoolean("ShowLevel1", Level1panelVisible, 50)
            {
                Text = loc._("Show Level1")
            });
            settings.Add(new SettingItemBoolean("ShowConfirmationOnClosePanel", this.UseCloseConfirmation, 60)
            {
                Text = loc._("Confirm on panel's close"),
            });

            if (this.ModeSelector != null)
            {
                settings.AddRange(this.ModeSelector.Settings);
            }

            List<SettingItem> generalGroupItems = new();
            generalGroupItems.Add(new SettingItemDouble("InterestRate", this.InterestRatePercent)
            {
                Minimum = 0,
                Increment = 0.01,
                DecimalPlaces = 2,
                Text = loc._("Interest rate, %")
            });

            // The selector stores the OptionPriceType as an int. The setter casts it back, so enum
            // values and these items must stay in step.
            generalGroupItems.Add(new SettingItemSelectorLocalized("IVCalculationPrice", new SelectItem(string.Empty, (int)this.IVCalculationPrice), new List<SelectItem>()
            {
                new SelectItem(loc._("Bid"), (int)OptionPriceType.Bid),
                new SelectItem(loc._("Ask"), (int)OptionPriceType.Ask),
                new SelectItem(loc._("Last"), (int)OptionPriceType.Last),
                new SelectItem(loc._("(Bid+Ask)/2"), (int)OptionPriceType.MiddlePrice),
            })
            { Text = loc._("IV calculation price") });

            // Only the model type is persisted. The setter builds a fresh model from this type
            // through PriceModel.CreateModel.
            generalGroupItems.Add(new SettingItemSelectorLocalized("PricingModel", new SelectItem(string.Empty, (int)this.PricingModel.Type), new List<SelectItem>()
            {
                new SelectItem(loc._("Black Scholes"), (int)PriceModels.BlackScholes),
                new SelectItem(loc._("Connection based"), (int)PriceModels.ConnectionBased),
            })
            { Text = loc._("Pricing model") });

            // Группы с настройками.
            // Группа "Запросы на бумаге"
            settings.Add(new SettingItemGroup("PaperRequests", this.requestManager.Settings, 0) { VisibilityMode = VisibilityMode.UserModeOnly });


            // Группа с настройками позиционного экрана
            try
            {
                // Settings come from the embedded positions panel when it exists. Before
                // embedding, the list cached by the setter is used instead, so a workspace saved
                // before the panel re-attached keeps its settings. Errors leave the group out.
                IList<SettingItem> positionsPanelSettings = new List<SettingItem>();
                if (positionsPanel == null)
                {
                    if (this.positionsPanelSettings != null)
                    {
                        positionsPanelSettings = this.positionsPanelSettings;
                    }
                }
                else
                {
                    positionsPanelSettings = this.positionsPanel.Settings;
                }
                settings.Add(new SettingItemGroup("PositionsPanel", positionsPanelSettings, 5) { VisibilityMode = VisibilityMode.UserModeOnly });

            }
            catch
            { }

            try
            {
                IList<SettingItem> ordersPanelSettings = new List<SettingItem>();
                if (ordersPanel == null)
                {
                    if (this.ordersPanelSettings != null)
                    {
                        ordersPanelSettings = this.ordersPanelSettings;
                    }
                }
                else
                {
                    ordersPanelSettings = ordersPanel.Settings;
                }
                settings.Add(new SettingItemGroup("OrdersPanel", ordersPanelSettings, 4) { VisibilityMode = VisibilityMode.UserModeOnly });
            }
            catch
            { }

            // Общие настройки про параметры расчета
            settings.Add(new SettingItemGroup("General", generalGroupItems, 10));
            // Настройки отображения. 
            settings.Add(new SettingItemGroup(OPTION_DESK_SETTING_GROUP, this.verticalDeskRenederer.Settings, 20));
            // Группа графика анализатора
            settings.Add(new SettingItemGroup("Analyzer", this.analyticsRenderer.Settings, 0));
            // Группа графика улыбки вопатильности
            settings.Add(new SettingItemGroup("VolatilitySmile", this.volatilitySmileRenderer.Settings, 0));
            // Группа настроек для панели - фришной линии под топбаром
            settings.Add(new SettingItemGroup(LEVEL1_BAR_SETTING_GROUP, this.level1BarManager.Settings, 30));

            // The live panel's ID is preferred. Until the panel re-attaches, the pending restore
            // ID is written back, so saving in between does not lose the link.
            string ordersPanelRestoreId = null;
            if (this.ordersPanel != null)
            {
                ordersPanelRestoreId = this.ordersPanel.ID;
            }
            else if (!string.IsNullOrEmpty(this.OrdersPanelRestoreId))
            {
                ordersPanelRestoreId = this.OrdersPanelRestoreId;
            }
            settings.Add(new SettingItemString("ordersPanelRestoreId", ordersPanelRestoreId)
            {
                VisibilityMode = VisibilityMode.UserModeOnly
            });


            string positionsPanelRestoreId = null;
            if (this.positionsPanel != null)
            {
                positionsPanelRestoreId = this.positionsPanel.ID;
            }
            else if (!string.IsNullOrEmpty(this.PositionsPanelRestoreId))
            {
                positionsPanelRestoreId = this.PositionsPanelRestoreId;
            }
            settings.Add(new SettingItemString("positionsPanelRestoreId", positionsPanelRestoreId)
            {
                VisibilityMode = VisibilityMode.UserModeOnly
            });

            try
            {
                // The ratios record the splitter positions. hKoef is the desk height divided by
                // the size of row 3; a 460 px desk over a 200 px row gives 2.3, the default. vKoef
                // is the desk width over the analyzer width. Any failure leaves out whichever
                // ratios were not yet added.
                var hashmap = this.Window.GetGridStructure();
                if (hashmap != null)
                {
                    double hKoef = OptionAnalyticsPanel.HKOEF_SPLITTER_DEFAULT;
                    double tabelHeightUnit;
                    tabelHeightUnit = hashmap.Rows[3].Size;
                    hKoef = verticalDeskRenederer.Size.Height / tabelHeightUnit;
                    settings.Add(new SettingItemDouble("hKoef", hKoef, 0)
                    {
                        VisibilityMode = VisibilityMode.UserModeOnly
                    });
                }
                double vKoef = 1;
                vKoef = (double)verticalDeskRenederer.Size.Width / (this.analyticsRenderer.Size.Width);
                settings.Add(new SettingItemDouble("vKoef", vKoef, 0)
                {
                    VisibilityMode = VisibilityMode.UserModeOnly
                });
            }
            catch
            { }

            return settings;
        }

        // base.Settings is applied first. The remaining items are then matched by name or by group
        // path, and any item that is absent keeps its current value.
        set
        {
            base.Settings = value;
            // The timer is reconfigured only when the period or the enabled state actually
            // changed, so re-applying identical settings does not restart its countdown.
            if (value.GetItemByName("AutoCenterPeriod") is SettingItemInteger autoCenterPeriod && autoCenterPeriod != null)
            {
                var newPeriod = (int)autoCenterPeriod.Value;
                var newUseAutoCenter = autoCenterPeriod.Enabled;
                if (this.autocenterPeriod != newPeriod || this.useAutocenter != newUseAutoCenter)
                {
                    this.autocenterPeriod = newPeriod;
                    this.useAutocenter = newUseAutoCenter;
                    this.SetupDerivativesInfoUpdateTimer();
                }
            }
            if (value.GetItemByName(OPTION_DESK_SETTING_GROUP) is SettingItemGroup verticalDeskRendererSettingsC && verticalDeskRendererSettingsC != null)
            {
                this.verticalDeskRenederer.Settings = (verticalDeskRendererSettingsC.Value as List<SettingItem>);
            }
            if (value.GetItemByName("Analyzer") is SettingItemGroup analyticsRendererSettingsC && analyticsRendererSettingsC != null)
            {
                this.analyticsRenderer.Settings = (analyticsRendererSettingsC.Value as List<SettingItem>);
            }

            if (value.GetItemByName("VolatilitySmile") is SettingItemGroup volatilitySmileRendererSettingsC && volatilitySmileRendererSettingsC != null)
            {
                this.volatilitySmileRenderer.Settings = (volatilitySmileRendererSettingsC.Value as List<SettingItem>);
            }

            if (value.GetItemByName("PaperRequests") is SettingItemGroup requestManagerSettings && requestManagerSettings != null)
            {
                this.requestManager.Settings = (requestManagerSettings.Value as List<SettingItem>);
            }

            // Level 1
            if (value.GetItemByName("ShowLevel1") is SettingItemBoolean show_level_one)
            {
                this.Level1panelVisible = (bool)show_level_one.Value;
            }

            // Interest rate
            if (value.GetItemByPath("General", "InterestRate") is SettingItemDouble interest_rate && interest_rate != null)
            {
                this.InterestRatePercent = (double)interest_rate.Value;
            }

            // IV calculation price/IVCalculationPrice
            if (value.GetItemByPath("General", "IVCalculationPrice") is SettingItemSelectorLocalized iv_calc_price && iv_calc_price != null)
            {
                this.IVCalculationPrice = (OptionPriceType)(int)(((SelectItem)iv_calc_price.Value).Value);
            }

            // Model type
            if (value.GetItemByPath("General", "PricingModel") is SettingItemSelectorLocalized model_type && model_type != null)
            {
                this.PricingModel = PriceModel.CreateModel((PriceModels)(int)(((SelectItem)model_type.Value).Value));
            }

            // Panels restore id
            if (value.GetItemByName("ordersPanelRestoreId") is SettingItemString ordersPanelRestoreId && ordersPanelRestoreId != null)
            {
                OrdersPanelRestoreId = (string)ordersPanelRestoreId.Value;
            }
            if (value.GetItemByName("positionsPanelRestoreId") is SettingItemString positionsPanelRestoreId && positionsPanelRestoreId != null)
            {
                PositionsPanelRestoreId = (string)positionsPanelRestoreId.Value;
            }

            var confirmOnClosePanel = value.GetItemByName("ShowConfirmationOnClosePanel");
            // The shared static confirmation flag is overwritten only when the user edited the
            // item. Settings restored from a workspace or template leave the flag as it is.
            if (confirmOnClosePanel is SettingItemBoolean useCloseConfirmItem && confirmOnClosePanel.ValueChangingReason == SettingItemValueChangingReason.UserInput)
            {
                UseCloseConfirmation = (bool)useCloseConfirmItem.Value;
            }

            // The desk receives the full list as well as its own group above, so it can also read
            // items outside the Option desk group.
            this.verticalDeskRenederer.Settings = value;

            try
            {
                // The grid is rebuilt only when both ratios are present. Parse or layout errors
                // are ignored, and the grid is then left as it was.
                if (value.GetItemByName("vKoef") is SettingItemDouble vKoefParsed && vKoefParsed != null)
                {
                    if (value.GetItemByName("hKoef") is SettingItemDouble hKoefParsed && hKoefParsed != null)
                    {
                        this.ReinitializeGridStructure((double)hKoefParsed.Value, (double)vKoefParsed.Value);
                    }
                }
            }
            catch { }

            this.ModeSelector.Settings = value;

            // graphics settings
            if (value.GetItemByName(LEVEL1_BAR_SETTING_GROUP) is SettingItemGroup level1Settings && level1Settings != null)
            {
                var parsedSettings = level1Settings.Value as IList<SettingItem>;
                if (parsedSettings != null)
                {

                    this.level1BarManager.Settings = parsedSettings;
                    this.Window.Invoke(this.OnLayoutUpdated);
                }
            }

            // Embedded panel settings are only cached here. EmbedPositionsPanel and
            // EmbedOrdersPanel apply them once the panels attach, and the getter returns them
            // until then.
            if (value.GetItemByName("PositionsPanel") is SettingItemGroup positionsPanelSettings && positionsPanelSettings != null)
            {
                var parsedSettings = positionsPanelSettings.Value as IList<SettingItem>;
                if (parsedSettings != null)
                {
                    this.positionsPanelSettings = parsedSettings;
                }
            }


            if (value.GetItemByName("OrdersPanel") is SettingItemGroup ordersPanelSettings && ordersPanelSettings != null)
            {
                var parsedSettings = ordersPanelSettings.Value as IList<SettingItem>;
                if (parsedSettings != null)
                {
                    this.ordersPanelSettings = parsedSettings;
                }
            }
        }
    }

    /// <summary>
    /// Only the interest rate inside the General group is treated as symbol-specific. Null is
    /// returned when base settings lack that item.
    /// </summary>
    public override IList<SettingItem> SettingsForSymbol
    {
        get
        {
            var item = base.SettingsForSymbol.GetItemByPath("General", "InterestRate");
            if (item != null)
            {
                return new List<SettingItem>()
                {
                   new SettingItemGroup("General", new List<SettingItem>()
                    {
                        item,
                    }),
                };
            }
            return null;
        }
    }

    /// <summary>
    /// A duplicated panel must not re-attach the original's embedded orders and positions panels.
    /// Removing the restore IDs makes the copy create its own panels.
    /// </summary>
    protected override IList<SettingItem> FilterSettingsForDublicate(IList<SettingItem> settings)
    {
        settings = base.FilterSettingsForDublicate(settings);
        var settingsHolder = new SettingsHolder(settings);
        settingsHolder.Remove("ordersPanelRestoreId");
        settingsHolder.Remove("positionsPanelRestoreId");
        return settingsHolder.Values.ToList();
    }

    public override void ProcessSettingsVisualGroups(IList<SettingItem> settings)
    {
        base.ProcessSettingsVisualGroups(settings);
        {
            var group = new SettingItemVisualGroup(loc._("General"), 10);
            settings.ApplyVisualGroup(group, "General");
        }
        {
            var group = new SettingItemVisualGroup(loc._(OptionAnalyticsPanel.OPTION_DESK_SETTING_GROUP), 20);
            settings.ApplyVisualGroup(group, OptionAnalyticsPanel.OPTION_DESK_SETTING_GROUP);
        }
        {
            var group = new SettingItemVisualGroup(loc._(OptionAnalyticsPanel.LEVEL1_BAR_SETTING_GROUP), 30);
            settings.ApplyVisualGroup(group, OptionAnalyticsPanel.LEVEL1_BAR_SETTING_GROUP);
        }
    }

    /// <summary>
    /// The desk recomputes its own size whenever the window is resized.
    /// </summary>
    protected override void Window_Resize(Size newSize)
    {
        this.CorrectVerticalDeskSize();
    }

    /// <summary>
    /// Runs periodically and turns the flags set by events into UI work. Nothing is refreshed while
    /// the symbol is a placeholder in Fake state.
    /// </summary>
    public override void OnAsyncTimer()
    {
        base.OnAsyncTimer();

        if (this.currentSymbol != null && this.currentSymbol.State == BusinessObjectState.Fake)
        {
            return;
        }
        if ((this.level1BarManager != null) && (this.verticalDeskRenederer != null))
        {
            this.level1BarManager.DefaultFont = this.verticalDeskRenederer.DefaultFont;
            this.level1BarManager.OnTimerTick();
            this.verticalDeskRenederer?.OnAsyncTimer();
        }
        this.volatilitySmileRenderer?.Tick(this.PricingModel, this.IVCalculationPrice, this.InterestRatePercent / 100.0);

        // The at-the-money row is recoloured only when the price moves, or after prevAtm was reset
        // to NaN or -1. Without a market price nothing is recoloured, because HaveCorrectATMPrice
        // ignores the strike midpoint fallback.
        var atmPrice = this.GetATMPrice();
        if (this.HaveCorrectATMPrice() && (this.prevAtm != atmPrice))
        {
            this.verticalDeskRenederer?.ColorATM(atmPrice);
            this.prevAtm = atmPrice;
        }

        this.colorMaxVolumeCount++;
        if (this.colorMaxVolumeCount > 1)
        {
            this.verticalDeskRenederer?.ColorMaxVolumeOI();
            this.colorMaxVolumeCount = 0;
        }

        // The flag is cleared before redrawing so that quotes arriving during the redraw schedule
        // another one. The smile is reset only after a strike load has set
        // needResetVolatilitySmileChart.
        if (this.needUpdateChart)
        {
            this.needUpdateChart = false;
            this.analyticsRenderer.UpdateChartData(false, false);
            this.volatilitySmileRenderer.UpdateChartData(this.prevAtm, this.needResetVolatilitySmileChart);
            this.needResetVolatilitySmileChart = false;
        }

        // Resizing on each tick picks up size changes the layout made without a window resize
        // event. The tick then tries to re-attach pending embedded panels.
        this.CorrectVerticalDeskSize();
        this.OnAsyncTimerEmbedded();

        if (this.needUpdateeRealPositionsInfo)
        {
            this.needUpdateeRealPositionsInfo = false;
            this.verticalDeskRenederer?.UpdateRealPositionsInfo(CurrentSymbol);
        }
    }




    public override void OnThemeChanged()
    {
        base.OnThemeChanged();
        // -1 is not a real price, so the next timer tick recolours the at-the-money row with the
        // new theme colours.
        this.prevAtm = -1;
        this.level1BarManager.OnThemeChanged();
        this.verticalDeskRenederer.OnThemeChanged();
        this.analyticsRenderer.OnThemeChanged();
        this.volatilitySmileRenderer.OnThemeChanged();
    }

    protected override void ShowContextMenu(NativeContextMenu contextMenu)
    {
        if (contextMenu == null)
        {
            return;
        }


        // The rollover entry is shown only for underliers the platform allows to roll. Its
        // sub-items are built lazily from GetSymbolsForRollover when the menu opens.
        this.rolloverMenuItem.Visible = CurrentSymbol != null
            && CurrentSymbol.IsAllowedForRollover();

        base.ShowContextMenu(contextMenu);
    }

    public override void OnKeyDown(NativeKeyEventArgs ev)
    {
        // The desk handles the key first; the base plugin then processes it as well.
        this.verticalDeskRenederer.ProccessKeyDown(ev);
        base.OnKeyDown(ev);
    }

    /// <summary>
    /// Exporting covers the option desk table only, not the charts or the embedded panels.
    /// </summary>
    protected override ExporterData GetExportData()
    {
        return this.verticalDeskRenederer.GetExpoprterData();
    }

    /// <summary>
    /// The previous strike load is cancelled even when this call then returns early. During a
    /// series load the request is dropped, because the series job ends with its own full reload.
    /// With fullReload false, from the auto-centre timer, the desk keeps its rows and the task only
    /// adds and removes the strikes that changed. The smile is cleared either way.
    /// </summary>
    private void ReloadDerivativesInfo(bool fullReload)
    {
        this.loadStrikesCancellationTokenSource?.Cancel();

        if (this.loadingSeriesNow)
        {
            return;
        }

        this.loadStrikesCancellationTokenSource = new CancellationTokenSource();
        var token = this.loadStrikesCancellationTokenSource.Token;

        this.derivativesLoadProcessor.Push(() =>
        {
            if (fullReload)
            {
                verticalDeskRenederer.ClearAll();
            }
            this.volatilitySmileRenderer.ClearAll();

            verticalDeskRenederer.State = OptionDeskState.Loading;
            this.volatilitySmileRenderer.State = OptionDeskState.Loading;

            // The selected series are read when the job runs, not when it is queued, so selections
            // made in between are included.
            ReloadDerivativesInfoTask(this.CurrentSymbol, verticalDeskRenederer.SelectedSeries, this.volatilitySmileRenderer.SelectedSeries, token);
        });
    }

    /// <summary>
    /// Reloads the option series for the current underlier and then, inside the same queued job,
    /// the strikes. Both cancellation sources are cancelled first so older jobs stop at their next
    /// check.
    /// </summary>
    private void ReloadSerriesForUnderlier()
    {
        // The selected exchange is captured before the job clears the combo, so the same exchange
        // can be re-selected in the new list when it still exists.
        string exchange = optionChainExchange.SelectedItem?.Value as string;

        verticalDeskRenederer.State = OptionDeskState.Loading;
        this.volatilitySmileRenderer.State = OptionDeskState.Loading;

        this.loadSerriesCancellationTokenSource?.Cancel();
        this.loadStrikesCancellationTokenSource?.Cancel();

        this.loadSerriesCancellationTokenSource = new CancellationTokenSource();
        var token = this.loadSerriesCancellationTokenSource.Token;

        var symbol = CurrentSymbol;
        // Series are requested for the trading symbol when the current symbol has one, otherwise
        // for the symbol itself.
        symbol = symbol?.GetTradingSymbol() ?? symbol;

        this.derivativesLoadProcessor.Push(() =>
        {
            this.loadingSeriesNow = true;

            verticalDeskRenederer.ClearAll();
            verticalDeskRenederer.Series = null;
            this.volatilitySmileRenderer.ClearAll();
            this.volatilitySmileRenderer.Series = null;
            optionChainExchange.Items.Clear();
            optionChainExchange.Visible = false;

            ProcessingText = "Loading series...";
            try
            {
                // An early return here exits the job; only the finally block runs, and no strike
                // reload is queued.
                if (symbol == null || symbol.State == BusinessObjectState.Fake)
                {
                    return;
                }
                if (token.IsCancellationRequested)
                {
                    return;
                }


                IList<OptionSerie> series = Core.Instance.GetOptionSeries(symbol);
                if (token.IsCancellationRequested)
                {
                    return;
                }
                // Series that expired before today's UTC date are dropped; a series expiring today
                // stays.
                series = series.Where(x => x.ExpirationDate >= Core.Instance.TimeUtils.DateTimeUtcNow.Date)?.ToList();
                this.serriesForCurrentSymbol = series;
                // Each distinct exchange becomes one combo item, with the exchange Id as its
                // value. The combo is shown only when there is a choice between two or more
                // exchanges.
                optionChainExchange.Items = series.Select(s => s.Exchange).Where(x => x != null).Distinct().Select(e => new ComboItem(e.ExchangeName, e.Id)).ToList();

                // define the item in the dropdown to select
                ComboItem item = optionChainExchange.Items.FirstOrDefault(x => x.Value as string == exchange) ?? optionChainExchange.Items.FirstOrDefault();
                var exchangeNotChanged = item != null && optionChainExchange.SelectedItem != null && item.Value as string == optionChainExchange.SelectedItem.Value as string;
                optionChainExchange.SelectedItem = item;
                optionChainExchange.Visible = optionChainExchange.Items.Count > 1;
                // The condition reads as (no previous exchange and no items) or exchange
                // unchanged. In those cases the handler is called directly so the desk and smile
                // still receive the new series list. In other cases the list reaches them only
                // through the ValueChanged subscription made in InitializeToolBars.
                if (exchange == null && !optionChainExchange.Items.Any() || exchangeNotChanged)
                {
                    this.OptionChainExchange_ValueChanged();
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                ProcessingText = string.Empty;
                this.loadingSeriesNow = false;
            }

            // Queued only after the finally block has cleared loadingSeriesNow, so this full
            // reload is not dropped by the guard in ReloadDerivativesInfo.
            ReloadDerivativesInfo(true);
        });
    }

    /// <summary>
    /// Loads strikes for every series selected on the desk or the smile and keeps the strikes near
    /// the at-the-money price for each renderer. It also updates the processor's option map and the
    /// strike range, then redraws the charts. It runs on the load processor and checks the token
    /// between each slow step.
    /// </summary>
    private void ReloadDerivativesInfoTask(Symbol symbol, IList<OptionSerie> selectedSeries, IList<OptionSerie> selectedSeriesVolatility, CancellationToken cancelationToken = default)
    {
        var symbolsRequiredDownloadHistory = new List<Symbol>();

        try
        {
            if (symbol == null || symbol.State == BusinessObjectState.Fake)
            {
                this.analyticsRenderer?.UpdateChartData(true, true);
                this.volatilitySmileRenderer?.UpdateChartData(this.prevAtm, true);
                return;
            }

            symbol = symbol.GetTradingSymbol() ?? symbol;

            var minStrike = double.MaxValue;
            var maxStrike = double.MinValue;

            if (cancelationToken.IsCancellationRequested)
            {
                return;
            }

            // Blocks the load worker for up to 15000 ms while waiting for a bid, ask, last or
            // previous close. Without one, FilterStrikesByCount centres on the strike midpoint.
            SpinWait.SpinUntil(this.HaveCorrectATMPrice, 15000);
            if (!this.HaveCorrectATMPrice())
            {
                Core.Instance.Loggers.Log($"OptionAnalytics. ATM price for {symbol} still not available after 30 seconds. Will use middle strike price.");
            }
            else
            {
                Core.Instance.Loggers.Log($"OptionAnalytics. ATM price for {symbol} = {this.GetATMPrice()}");
            }

            if (cancelationToken.IsCancellationRequested)
            {
                return;
            }

            // The processor's option map is rebuilt from scratch and filled only for series
            // selected on the desk; series selected only on the smile are left out.
            this.processor.SelectedOptions.Clear();

            // The union fetches strikes once for a series selected on both the desk and the smile.
            var uniqueSerries = selectedSeries.Union(selectedSeriesVolatility).ToList();
            for (int i = 0; i < uniqueSerries.Count; i++)
            {
                var serie = uniqueSerries[i];
                if (cancelationToken.IsCancellationRequested)
                {
                    return;
                }

                this.ProcessingText = $"Loading strikes for {serie.VisualName}...";
                IList<Symbol> strikes = Core.Instance.GetStrikes(serie);
                if (!strikes.Any())
                {
                    continue;
                }

                if (cancelationToken.IsCancellationRequested)
                {
                    return;
                }

                if (selectedSeries.Contains(serie))
                {
                    this.processor.SelectedOptions[serie] = strikes;
                }

                // The range covers all strikes of the series, not just the filtered window, so the
                // analyzer axis spans the whole chain.
                minStrike = Math.Min(minStrike, strikes.Min(a => a.StrikePrice));
                maxStrike = Math.Max(maxStrike, strikes.Max(a => a.StrikePrice));

                IList<Symbol> strikesForAnalyser;
                strikesForAnalyser = FilterStrikesByCount(strikes, this.verticalDeskRenederer.StrikesCount);

                IList<Symbol> filteredStrikesForSmile;
                filteredStrikesForSmile = FilterStrikesByCount(strikes, this.volatilitySmileRenderer.StrikesCount);

                strikesForAnalyser = strikesForAnalyser.OrderBy(s => s.StrikePrice).ToList();
                filteredStrikesForSmile = filteredStrikesForSmile.OrderBy(s => s.StrikePrice).ToList();

                if (cancelationToken.IsCancellationRequested)
                {
                    return;
                }

                this.ProcessingText = $"Subscribing for quotes for {serie.VisualName}...";
                // The desk is updated by difference rather than rebuilt. If it holds strikes 100,
                // 105 and 110 and the new window is 105, 110 and 115, it deletes 100 and adds 115,
                // and existing rows keep their state.
                if (this.verticalDeskRenederer.SelectedSeries.Contains(serie))
                {
                    var strikesForSerieNow = this.verticalDeskRenederer.GetStrikesForSeriesByPrice(serie, symbol);

                    var strikesForRemove = strikesForSerieNow
                        .Where(i => !strikesForAnalyser.Any(x => x.StrikePrice == i))
                        .ToList();
                    this.verticalDeskRenederer.DeleteStrikesForSeriesByPrice(strikesForRemove);


                    var strikesForAdd = strikesForAnalyser
                        .Where(i => !strikesForSerieNow.Contains(i.StrikePrice))
                        .ToList();
                    this.verticalDeskRenederer.AddStrikesForSeries(strikesForAdd, serie, symbol);
                    this.needUpdateeRealPositionsInfo = true;

                    symbolsRequiredDownloadHistory.AddRange(strikesForAnalyser);
                }

                if (this.volatilitySmileRenderer.SelectedSeries.Contains(serie))
                {
                    this.volatilitySmileRenderer.AddStrikesForSeries(filteredStrikesForSmile, serie, symbol);
                    needResetVolatilitySmileChart = true;
                }
            }

            // The change is checked before the stored range is updated. When no series returned
            // strikes, min and max keep their sentinels, the stored range keeps its old values,
            // and the comparison reports a change.
            var updateStrikesForChart = currentSymbolMinStrike != minStrike || currentSymbolMaxStrike != maxStrike;
            if (minStrike != double.MaxValue)
            {
                currentSymbolMinStrike = minStrike;
            }
            if (maxStrike != double.MinValue)
            {
                currentSymbolMaxStrike = maxStrike;
            }

            if (cancelationToken.IsCancellationRequested)
            {
                return;
            }

            this.analyticsRenderer?.UpdateChartData(updateStrikesForChart, updateStrikesForChart);
            this.volatilitySmileRenderer?.UpdateChartData(this.prevAtm, updateStrikesForChart);
            this.verticalDeskRenederer.RestoreGroupsState();
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
        finally
        {
            // Runs even after a cancellation return. The load status is cleared, and each renderer
            // leaves the Loading state: NoData without series, NoSelectedData with series but no
            // selection, and Normal otherwise.
            this.ProcessingText = null;
            if (this.verticalDeskRenederer.Series != null && this.verticalDeskRenederer.Series.Count > 0)
            {
                if (this.verticalDeskRenederer.SelectedSeries.Count > 0)
                {
                    this.verticalDeskRenederer.State = OptionDeskState.Normal;
                }
                else
                {
                    this.verticalDeskRenederer.State = OptionDeskState.NoSelectedData;
                }
            }
            else
            {
                this.verticalDeskRenederer.State = OptionDeskState.NoData;
            }

            if (this.volatilitySmileRenderer.Series != null && this.volatilitySmileRenderer.Series.Count > 0)
            {
                if (this.volatilitySmileRenderer.SelectedSeries.Count > 0)
                {
                    this.volatilitySmileRenderer.State = OptionDeskState.Normal;
                }
                else
                {
                    this.volatilitySmileRenderer.State = OptionDeskState.NoSelectedData;
                }
            }
            else
            {
                this.volatilitySmileRenderer.State = OptionDeskState.NoData;
            }
        }

        // Reached only when the task completes or throws, not after an early return. Resetting to
        // NaN makes the next timer tick recolour the at-the-money row for the new strikes.
        this.prevAtm = double.NaN;
        ReloadDerivativesInfoTaskHistory(symbolsRequiredDownloadHistory, cancelationToken);
    }

    private void ReloadDerivativesInfoTaskHistory(IList<Symbol> symbolsRequiredDownloadHistory, CancellationToken cancelationToken)
    {
    }

    /// <summary>
    /// Compares calendar dates only, ignoring the time of day and the DateTimeKind.
    /// </summary>
    private static bool IsSameDay(DateTime dt1, DateTime dt2)
    {
        return dt1.Year == dt2.Year && dt1.Month == dt2.Month && dt1.Day == dt2.Day;
    }

    /// <summary>
    /// Returns every option, calls and puts alike, whose strike lies in a window of distinct
    /// strikes around the at-the-money price. The result keeps the input order. int.MaxValue
    /// returns the whole list unchanged.
    /// </summary>
    private IList<Symbol> FilterStrikesByCount(IList<Symbol> strikes, int requiredStrikesCount)
    {
        if (strikes == null || strikes.Count == 0)
        {
            return strikes;
        }

        // Without an options or all-in-one licence, either global or for this symbol, more than
        // four strikes are refused. A licence error is raised and the count is cut to 4.
        if (requiredStrikesCount > 4)
        {
            if (Core.Instance.Licences.GetLicenceRuleItem("OPTIONS_PACKAGE") == null
                && Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE") == null
                && !Core.Instance.RulesManager.IsAllowedBySymbol(this.CurrentSymbol, "ALLINONE_PACKAGE")
                && !Core.Instance.RulesManager.IsAllowedBySymbol(this.CurrentSymbol, "OPTIONS_PACKAGE"))
            {
                Core.Instance.Licences.OnLicenceCheckError("Your licence allows only limited usage (4 strikes) for 'Option analytics'.", null);
                requiredStrikesCount = 4;
            }
        }
        // The midpoint is taken from the first and last elements as they arrive, so it is the
        // middle strike only when the input is sorted by strike.
        this.fixForATM = (strikes[0].StrikePrice + strikes[^1].StrikePrice) / 2.0;
        if (requiredStrikesCount == int.MaxValue) return strikes;
        var resultStrikes = new List<Symbol>();
        var middlePrice = this.GetATMPrice();
        if (middlePrice == 0)
        {
            middlePrice = this.fixForATM;
            Core.Instance.Loggers.Log($"OptionAnalytis. ATM price not available for {this.currentSymbol}. Will use middle strike price: {middlePrice}");
        }

        // middleIndex strikes are taken below and above the first strike strictly greater than the
        // ATM price. For strikes 90 to 115 in steps of 5, ATM 101 and count 4, the first strike
        // above is 105 at index 3. The window is indexes 1 to 4: 95, 100, 105 and 110. A count of
        // 5 also gives middleIndex 2 and the same four strikes.
        int middleIndex = (requiredStrikesCount) / 2;
        var strikeGroups = strikes
            .GroupBy(a => a.StrikePrice)
            .OrderBy(a => a.Key)
            .ToArray();
        var middlePriceStrikes = new List<double>();
        // When no strike is above the ATM price, startIndex stays 0 and the window covers only the
        // lowest strikes.
        var startIndex = 0;
        for (int i = 0; i < strikeGroups.Length; i++)
        {
            if (strikeGroups[i].Key > middlePrice)
            {
                startIndex = i;
                break;
            }
        }

        for (int i = (startIndex - middleIndex); i < (startIndex + middleIndex); i++)
        {
            if (i < 0)
            {
                continue;
            }

            if (i >= strikeGroups.Length)
            {
                break;
            }

            if (i > -1 && i < strikeGroups.Length)
            {
                middlePriceStrikes.Add(strikeGroups[i].Key);
            }
        }

        // Options are selected by value between the window's lowest and highest strike, so every
        // option on each of those strikes is included.
        var minStrike = middlePriceStrikes.Min();
        var maxStrike = middlePriceStrikes.Max();

        foreach(var strike in strikes.Where(a => a.StrikePrice >= minStrike && a.StrikePrice <= maxStrike))
        {
            resultStrikes.Add(strike);
        }

        return resultStrikes.ToList();
    }

    /// <summary>
    /// Order matters here. The grid is built before the splitters are placed in it, and the
    /// processor before the desk that takes it. The toolbars come before the level1 callbacks,
    /// because InitializeToolBars creates level1BarManager. IVCalculationPrice is set after the
    /// desk exists so the value reaches it.
    /// </summary>
    public override void Initialize()
    {
        base.Initialize();
        AllowDataExport = true;

        this.ReinitializeGridStructure();
        // The horizontal splitter occupies grid row 2 between the desk area and the tabbed panels.
        // The two column splitters occupy columns 1 and 3 of row 1, between the three content
        // columns.
        this.horizontalSplitter = this.Window.CreateSplitterControl(NativeSplitterType.Row);
        this.horizontalSplitter.Layout.Row = 2;
        this.horizontalSplitter.Layout.ColumnSpan = 5;
        this.horizontalSplitter.Layout.Margin = new NativeThickness(3, 0, 3, 0);


        this.verticalSplitter = this.Window.CreateSplitterControl(NativeSplitterType.Column);
        this.verticalSplitter.Layout.Row = 1;
        this.verticalSplitter.Layout.Column = 1;
        this.verticalSplitter.Layout.Margin = new NativeThickness(0, 0, 0, 0);

        this.verticalSplitter2 = this.Window.CreateSplitterControl(NativeSplitterType.Column);
        this.verticalSplitter2.Layout.Row = 1;
        this.verticalSplitter2.Layout.Column = 3;
        this.verticalSplitter2.Layout.Margin = new NativeThickness(0, 0, 0, 0);

        this.Window.WindowLoadedNative += Window_WindowLoadedNative;

        this.requestManager = new PaperRequestManager();
        this.processor = new OptionAnalyticsProcessor(this.requestManager);
        this.processor.OnRequestAdded += this.Processor_OnRequestChanges;
        this.processor.OnRequestModified += this.Processor_OnRequestChanges;
        this.processor.OnRequestRemoved += this.Processor_OnRequestChanges;
        this.processor.OnSelectedChanged += this.Processor_OnSelectedChanges;

        this.PricingModel = PriceModel.CreateModel();
        this.InitializeToolBars();

        this.ModeSelector = new OptionAnalyticsModeSelector();
        this.ModeSelector.OnModeChanged += ModeSelector_OnModeChanged;

        this.verticalDeskRenederer = new VerticalDeskRenederer(this.Window, this.processor);
        this.verticalDeskRenederer.Initialize();
        this.verticalDeskRenederer.OnShowContextMenu += ShowContextMenu;
        this.verticalDeskRenederer.HeaderContextMenuReady += this.ShowHeaderContextMenu;
        this.verticalDeskRenederer.OnSelectedSeriesChanged += this.VerticalDeskRenederer_OnSelectedSeriesChanged;
        this.verticalDeskRenederer.OnStrikesCountChanged += this.VerticalDeskRenederer_OnStrikesCountChanged;
        this.verticalDeskRenederer.OnDoDragDrop += this.VerticalDeskRenederer_OnDoDragDrop;
        this.verticalDeskRenederer.OnSelectedStrikeChanged += VerticalDeskRenederer_OnSelectedStrikeChanged;
        this.verticalDeskRenederer.PricingModel = this.PricingModel;

        this.analyticsRenderer = new AnalyticsRenderer(this.Window);
        this.analyticsRenderer.RequestChartCalculationsData += this.AnalyticsRenderer_RequestChartCalculationsData;
        this.analyticsRenderer.Initialize();

        this.volatilitySmileRenderer = new VolatilitySmileRenderer(this.Window);
        this.volatilitySmileRenderer.RequestChartCalculationsData += this.AnalyticsRenderer_RequestChartCalculationsData;
        this.volatilitySmileRenderer.Initialize();
        this.volatilitySmileRenderer.OnSelectedSeriesChanged += this.VerticalDeskRenederer_OnSelectedSeriesChanged;
        this.volatilitySmileRenderer.OnStrikesCountChanged += this.VerticalDeskRenederer_OnStrikesCountChanged;

        this.ModeSelector.IsOptionsDeskVisible = true;
        this.verticalDeskRenederer.State = OptionDeskState.NoData;

        this.IVCalculationPrice = OptionPriceType.Ask;
        this.derivativesLoadProcessor = new ActionBufferedProcessor();
        this.derivativesLoadProcessor.Start();

        // Each sub-item rolls the current underlier into the chosen contract. The current contract
        // is listed but disabled. The list is built from CurrentSymbol at the moment the menu
        // opens.
        this.rolloverMenuItem = new NativeMenuItem
        {
            ItemsInitizalizationFunc = () => Core.Instance.GetSymbolsForRollover(CurrentSymbol)?.Select(contract => new NativeMenuItem
            {
                Text = $"{contract.Name} ({contract.ExpirationDate:d})",
                Enabled = !contract.Equals(CurrentSymbol),
                Action = _ =>
                    Rollover(new RolloverParameters
                    {
                        SymbolsMap = new()
                        {
                            { CurrentSymbol, contract }
                        },
                    }, System.Threading.CancellationToken.None),
            }).ToList(),
        };
        this.verticalDeskRenederer.ContextMenuItems.Add(this.rolloverMenuItem);

        // Position events fire for all symbols; Instance_PositionsChanged keeps only those on
        // options of the current underlier.
        Core.Instance.PositionAdded += Instance_PositionsChanged;
        Core.Instance.PositionRemoved += Instance_PositionsChanged;

        // Linking is limited to symbol and account, which publish and receive the underlier and
        // the account.
        this.RegisterService<LinkingPluginService>(s =>
        {
            s.AllowedScopes = new[]
            {
                LinkingScope.Symbol,
                LinkingScope.Account,
            };
        });

        // These callbacks let the level1 bar open its own settings group and request a relayout,
        // which is marshalled to the window thread.
        this.level1BarManager.OpenSettings = () =>
        {
            this.ShowPanelSettings(OptionAnalyticsPanel.LEVEL1_BAR_SETTING_GROUP);
        };
        this.level1BarManager.LayoutUpdateRequest = () =>
        {
            this.Window.Invoke(this.OnLayoutUpdated);
        };
    }

    private void Instance_PositionsChanged(Position obj)
    {
        // Only positions whose symbol's underlier is the current symbol are counted. A position on
        // the underlier itself does not set the flag.
        if (obj.Symbol.Underlier == CurrentSymbol)
        {
            this.needUpdateeRealPositionsInfo = true;
        }
    }

    private void VerticalDeskRenederer_OnSelectedStrikeChanged(Symbol symbol)
    {
        // Selecting a strike on the desk publishes that option contract to linked panels. The
        // panel itself ignores option symbols in its CurrentSymbol setter.
        this.PublishLinking(LinkingScope.Symbol, symbol);
    }

    private void InitializeToolBars()
    {
        this.mainPluginToolBarRenderer = new ToolBarRenderer(this.Window);
        this.mainPluginToolBarRenderer.Initialize();
        this.mainPluginToolBarRenderer.Padding = new NativeThickness(5, 5, 5, 0);

        // This filter excludes options. Option contracts are also rejected in
        // SymbolToolbarItem_ValueChanged and CurrentSymbol.
        this.mainPluginToolBarRenderer.AddItem(this.symbolToolbarItem = new ToolBarRendererSymbolItem()
        {
            Filtration = new SymbolLookupViewControllerFiltration()
            {
                FiltrationType = SymbolLookupViewControllerFiltrationType.Exclude,
                SymbolTypelist = new[] { SymbolType.Option }.ToList(),
            },
            ItemType = ToolBarRendererSymbolItemType.Search,
            Padding = 5,
        });

        this.mainPluginToolBarRenderer.AddItem(this.accountToolbarItem = new ToolBarRendererAccountItem()
        {
            Padding = 5,
            Owner = this,
        });
        // Changing the account updates the processor, the positions panel and linked panels.
        this.accountToolbarItem.ValueChanged += this.AccountToolbarItem_ValueChanged;

        // The exchange combo starts hidden. ReloadSerriesForUnderlier fills it and shows it only
        // when the series span more than one exchange.
        this.mainPluginToolBarRenderer.AddItem(this.optionChainExchange = new ToolbarRendererComboBoxItem()
        {
            Width = 120,
            Height = 20,
            TextCorrectionY = -2,
            Padding = 5,
            Visible = false
        });
        this.optionChainExchange.ValueChanged += this.OptionChainExchange_ValueChanged;

        this.mainPluginToolBarRenderer.AddItem(this.processingTextToolbarItem = new ToolBarRendererLabelItem()
        {
            Height = 16,
            HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Center,
            ForeColor = System.Drawing.Color.FromArgb(50, 219, 135),
            Padding = 5,
        });

        this.mainPluginToolBarRenderer.AddItem(this.optionPanelModeButtonItem = new ToolBarRendererButtonItem()
        {
            ContentType = ToolBarRendererButtonItemContentType.TextOnly,
            Width = 95,
            Height = 20,
            Padding = 5,
            TextCorrectionY = -2,
            TextCorrectionX = -1,
            HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
        });

        this.symbolToolbarItem.ValueChanged += this.SymbolToolbarItem_ValueChanged;
        this.symbolToolbarItem.OnDoDragDrop += SymbolController_OnDoDragDrop;

        // The mode popup is opened as a separate plugin that receives the ModeSelector itself. It
        // is placed 80 px left of the button's screen position, just below the button.
        this.optionPanelModeButtonItem.OnMouseClick += (ToolBarRendererBaseItem a) =>
        {
            var controlLocation = this.mainPluginToolBarRenderer.PointToScreen(this.optionPanelModeButtonItem.ClientRectangle.Location.X, this.optionPanelModeButtonItem.ClientRectangle.Location.Y);
            var point = new Point(controlLocation.X - 80, controlLocation.Y + this.optionPanelModeButtonItem.ClientRectangle.Height);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "OptionAnalyticsSelectModePopupScreen",
                Parameters = new PluginParameters("PARAMETER", this.ModeSelector).Add("POSITION", point),
            });
        };

        // The level1 bar and the tab strip are created here rather than in Initialize, so
        // OnLayoutUpdated and Settings can use them once the toolbars exist.
        this.level1BarManager = new Level1BarManager(this.Window);
        this.level1BarManager.Initialize();

        this.tabsToolBarRenderer = new GroupPanelTabsRenderer(this.Window);
        this.tabsToolBarRenderer.Initialize();
        this.tabsToolBarRenderer.AllowMovingTabs = false;
    }

    /// <summary>
    /// Quotes on both the symbol and its trading symbol mark the charts dirty, so analytics react
    /// whichever of the two receives market data.
    /// </summary>
    private void Subscribe()
    {
        if (this.CurrentSymbol != null)
        {
            this.CurrentSymbol.NewQuote += this.CurrentSymbol_AnyQuote;
            this.CurrentSymbol.NewLast += this.CurrentSymbol_AnyQuote;

            var underlyingSymbol = this.CurrentSymbol.GetTradingSymbol();
            if (underlyingSymbol != null)
            {
                underlyingSymbol.NewQuote += this.CurrentSymbol_AnyQuote;
                underlyingSymbol.NewLast += this.CurrentSymbol_AnyQuote;
            }
        }
    }

    /// <summary>
    /// Mirrors Subscribe and must be called while CurrentSymbol still holds the symbol it
    /// subscribed to.
    /// </summary>
    private void Unsubscribe()
    {
        if (this.CurrentSymbol != null)
        {
            this.CurrentSymbol.NewQuote -= this.CurrentSymbol_AnyQuote;
            this.CurrentSymbol.NewLast -= this.CurrentSymbol_AnyQuote;

            var underlyingSymbol = this.CurrentSymbol.GetTradingSymbol();
            if (underlyingSymbol != null)
            {
                underlyingSymbol.NewQuote -= this.CurrentSymbol_AnyQuote;
                underlyingSymbol.NewLast -= this.CurrentSymbol_AnyQuote;
            }
        }
    }

    /// <summary>
    /// Only a flag is set, so a burst of quotes leads to a single chart redraw on the next
    /// OnAsyncTimer tick.
    /// </summary>
    private void CurrentSymbol_AnyQuote(Symbol symbol, MessageQuote last)
    {
        this.needUpdateChart = true;
    }

    /// <summary>
    /// Null counts as allowed so the panel can be cleared. Option contracts and symbols with no
    /// available options are rejected.
    /// </summary>
    private static bool IsAllowedSymbol(Symbol symbol)
    {
        if (symbol == null)
        {
            return true;
        }

        if (symbol.SymbolType == SymbolType.Option)
        {
            return false;
        }

        if ((AvailableDerivatives)symbol.AvailableOptions == AvailableDerivatives.None)
        {
            return false;
        }

        return true;
    }

    /// <summary>
    /// Keeps each tab's caption equal to its embedded panel's title, matching the tab through its
    /// Tag.
    /// </summary>
    private void Plugin_OnTitleChanged(Plugin obj)
    {
        foreach (var toolbarItem in this.tabsToolBarRenderer.Items)
        {
            if (toolbarItem.Tag is Plugin pluginForTab && obj.Equals(pluginForTab))
            {
                (toolbarItem as ToolBarRendererGroupPanelItem).Text = pluginForTab.TitleWithDetails;
            }
        }
    }

    private ToolBarRendererGroupPanelItem CreateTabItem(string name, object obj, bool isSelected)
    {
        ToolBarRendererGroupPanelItem toolbarItem = new ToolBarRendererGroupPanelItem
        {
            Tag = obj,
            Text = name,
            IsSimulated = false,
            AllowClose = false,
            Selected = isSelected,
            AllowBurger = false,
        };

        toolbarItem.OnMouseClick += this.TabItem_OnMouseClick;
        return toolbarItem;
    }

    /// <summary>
    /// Bid is preferred, then ask, last and previous close. Each candidate counts only when it is
    /// neither NaN nor its default value. After those comes the strike midpoint, and 0 when nothing
    /// is known.
    /// </summary>
    private double GetATMPrice()
    {
        if (this.currentSymbol == null)
        {
            return 0;
        }

        if (!this.currentSymbol.Bid.IsNanOrDefault())
        {
            return this.currentSymbol.Bid;
        }

        if (!this.currentSymbol.Ask.IsNanOrDefault())
        {
            return this.currentSymbol.Ask;
        }

        if (!this.currentSymbol.Last.IsNanOrDefault())
        {
            return this.currentSymbol.Last;
        }

        if (!this.currentSymbol.PrevClose.IsNanOrDefault())
        {
            return this.currentSymbol.PrevClose;
        }


        if (this.fixForATM != 0)
        {
            return this.fixForATM;
        }

        return 0;
    }

    /// <summary>
    /// Same order of checks as GetATMPrice but without the strike midpoint fallback, so it reports
    /// true only when the underlier has real price data.
    /// </summary>
    private bool HaveCorrectATMPrice()
    {
        if (this.currentSymbol == null)
        {
            return false;
        }

        if (!this.currentSymbol.Bid.IsNanOrDefault())
        {
            return true;
        }

        if (!this.currentSymbol.Ask.IsNanOrDefault())
        {
            return true;
        }

        if (!this.currentSymbol.Last.IsNanOrDefault())
        {
            return true;
        }

        if (!this.currentSymbol.PrevClose.IsNanOrDefault())
        {
            return true;
        }

        return false;
    }

    /// <summary>
    /// Selection is exclusive. The clicked tab is selected, the others are deselected, and each
    /// embedded panel's window is shown only while its tab is selected.
    /// </summary>
    private void TabItem_OnMouseClick(ToolBarRendererBaseItem obj)
    {
        foreach (ToolBarRendererBaseItem toolbarItem in tabsToolBarRenderer.Items)
        {
            if (toolbarItem is ToolBarRendererGroupPanelItem toolbarItemForGroup)
            {
                toolbarItemForGroup.Selected = toolbarItem.Equals(obj);

                if (toolbarItemForGroup.Tag is Plugin pluginForTab)
                {
                    pluginForTab.Window.Layout.Visible = toolbarItemForGroup.Selected;
                }
            }
        }
    }

    private void SymbolToolbarItem_ValueChanged()
    {
        var s = this.symbolToolbarItem.CurrentSymbol;
        // A disallowed pick is undone by putting the current symbol back into the toolbar item;
        // nothing else changes.
        if (!IsAllowedSymbol(s))
        {
            if ((this.symbolToolbarItem != null) && (this.symbolToolbarItem.CurrentSymbol != this.CurrentSymbol))
            {
                this.symbolToolbarItem.CurrentSymbol = this.CurrentSymbol;
            }

            return;
        }

        this.CurrentSymbol = s;
        if (CurrentSymbol != null)
        {
            // The symbol's default account is chosen with the current account passed as a hint.
            CurrentAccount = CurrentSymbol.GetDefaultAccount(CurrentAccount);
        }

        // The embedded panels filter by the current symbol through FilterTradingObjects, so they
        // are repopulated after the switch.
        this.ordersPanel?.Populate();
        if (this.positionsPanel != null)
        {
            this.positionsPanel.CurrentSymbol = s;
            this.positionsPanel.Populate();
        }
        this.UpdateTitle();
    }

    private void AccountToolbarItem_ValueChanged()
    {
        this.processor.ActiveAccount = this.CurrentAccount;
        if (this.positionsPanel != null)
        {
            this.positionsPanel.CurrentAccount = CurrentAccount;
        }
        this.PublishLinking(LinkingScope.Account, this.CurrentAccount);
    }

    private void OptionChainExchange_ValueChanged()
    {
        IList<OptionSerie> series;
        object exchange = optionChainExchange.SelectedItem?.Value;
        string exchangeId = exchange as string;

        // A null exchange id, when the combo has no selection, passes every series. Otherwise only
        // series from that exchange go to the desk and the smile.
        series = exchangeId == null
            ? this.serriesForCurrentSymbol
            : this.serriesForCurrentSymbol?.Where(s => s.Exchange?.Id == exchangeId)?.ToList();
        this.verticalDeskRenederer.Series = series;
        this.volatilitySmileRenderer.Series = series;
    }

    private void CorrectVerticalDeskSize()
    {
        this.verticalDeskRenederer?.Resize();
    }

    /// <summary>
    /// Once the native window has loaded, the desk is sized to its cell and the layout is applied
    /// for the first time.
    /// </summary>
    public void Window_WindowLoadedNative()
    {
        this.verticalDeskRenederer?.Resize();
        this.OnLayoutUpdated();
    }

    /// <summary>
    /// Collects what the analyzer and smile charts compute with. That means the selected paper
    /// requests and those real positions on this underlier whose ids are in the processor's
    /// selected cache, along with the strike range and calculation settings. It returns null
    /// without a symbol.
    /// </summary>
    private ChartCalculationsData AnalyticsRenderer_RequestChartCalculationsData()
    {
        if (this.CurrentSymbol == null)
        {
            return null;
        }

        List<PositionContainer> requests = new List<PositionContainer>();
        for (int i = 0; i < this.requestManager.Requests.Count; i++)
        {
            if (this.requestManager.Requests[i].IsSelected)
            {
                requests.Add(new PositionContainer(this.requestManager.Requests[i]));
            }
        }

        foreach (var position in Core.Instance.Positions.Where(x => this.FilterTradingObjects(x)))
        {
            if (processor.RealPositionsSelectedCache.Contains(position.Id))
            {
                requests.Add(new PositionContainer(position));
            }
        }

        return new ChartCalculationsData
        {
            Underlier = this.CurrentSymbol,
            Positions = requests,
            MaxStrike = this.currentSymbolMaxStrike,
            MinStrike = this.currentSymbolMinStrike,
            PricingModel = this.PricingModel,
            IVCalculationPriceType = this.IVCalculationPrice,
            InterestRatePercent = this.InterestRatePercent / 100.0,
        };
    }

    private void ReinitializeGridStructure(double hKoef= HKOEF_SPLITTER_DEFAULT, double vKoef = VKOEF_SPLITTER_DEFAULT)
    {
        // Zero or NaN ratios, for example from a failed measurement, fall back to the defaults.
        if (hKoef.IsNanOrDefault())
        {
            hKoef = HKOEF_SPLITTER_DEFAULT;
        }
        if (vKoef.IsNanOrDefault())
        {
            vKoef = VKOEF_SPLITTER_DEFAULT;
        }

        const int StartKoef = 100;
        
        // The weights are the base weight times the ratios, truncated to int. hKoef 2.3 gives the
        // desk row 230 against 100 for the bottom row, and vKoef 1.0 gives the first column 100,
        // the same as the other two content columns.
        this.Window.ReinitializeGridStructure(
            new NativeGridDefinition
            {
                Rows = new List<NativeGridItemDefinitionDefinition>()
                {
                    new NativeGridItemDefinitionDefinition(true, 100),
                    new NativeGridItemDefinitionDefinition(false, (int)(StartKoef * hKoef)),
                    new NativeGridItemDefinitionDefinition(true, 100),
                    new NativeGridItemDefinitionDefinition(false, StartKoef),
                },
                Columns = new List<NativeGridItemDefinitionDefinition>()
                {
                    new NativeGridItemDefinitionDefinition(false, (int)(StartKoef * vKoef)),
                    new NativeGridItemDefinitionDefinition(true, 100),
                    new NativeGridItemDefinitionDefinition(false, StartKoef),
                    new NativeGridItemDefinitionDefinition(true, 100),
                    new NativeGridItemDefinitionDefinition(false, StartKoef),
                },
            }
            );
    }

    /// <summary>
    /// The period is in minutes. When auto-centre is disabled, both due time and period become
    /// infinite, which stops the timer without disposing it.
    /// </summary>
    private void SetupDerivativesInfoUpdateTimer()
    {
        if (this.useAutocenter)
        {
            this.derivativesInfoUpdateTimer.Change(TimeSpan.FromMinutes(this.autocenterPeriod), TimeSpan.FromMinutes(this.autocenterPeriod));
        }
        else
        {
            this.derivativesInfoUpdateTimer.Change(Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
        }
    }

    /// <summary>
    /// Runs on a thread-pool thread. The partial reload re-centres the strike window on the current
    /// price without clearing the desk.
    /// </summary>
    private void DerivativesInfoUpdateTimer_Tick(object state)
    {
        this.ReloadDerivativesInfo(false);
    }

    protected override void OnPluginStateChanged()
    {
        base.OnPluginStateChanged();

        // Companion panels are created only for a freshly populated panel. A panel restored from a
        // workspace re-attaches its saved panels through the restore IDs instead.
        if (this.PluginState == PluginState.Populated)
        {
            this.CreatePositionsPanel();
            this.CreateOrdersPanel();
        }
    }

    /// <summary>
    /// When a template is loaded with new plugin IDs, the pending restore IDs are mapped to the new
    /// ones so the saved panels can still be found.
    /// </summary>
    public override void ReplaceGUID(Dictionary<string, string> guidMaps)
    {
        base.ReplaceGUID(guidMaps);

        if (!string.IsNullOrEmpty(OrdersPanelRestoreId))
        {
            if (guidMaps.TryGetValue(OrdersPanelRestoreId, out var outId))
            {
                OrdersPanelRestoreId = outId;
            }
        }
        if (!string.IsNullOrEmpty(PositionsPanelRestoreId))
        {
            if (guidMaps.TryGetValue(PositionsPanelRestoreId, out var outId))
            {
                PositionsPanelRestoreId = outId;
            }
        }
    }

    /// <summary>
    /// The embedded orders and positions panels are saved together with this panel, ahead of
    /// whatever the base class adds.
    /// </summary>
    public override List<IPlugin> GetPanelsForSaveTemplate()
    {
        var result = new List<IPlugin>();
        if (this.ordersPanel != null)
        {
            result.Add(this.ordersPanel);
        }

        if (this.positionsPanel != null)
        {
            result.Add(this.positionsPanel);
        }

        result.AddRange(base.GetPanelsForSaveTemplate());
        return result;
    }

    /// <summary>
    /// Paper requests and embedded panel links are left out of layout settings, which keep only the
    /// view configuration.
    /// </summary>
    public override IList<SettingItem> SettingsToLayout
    {
        get
        {
            var settings = new SettingsHolder(base.SettingsToLayout);
            settings.Remove("PaperRequests");
            settings.Remove("ordersPanelRestoreId");
            settings.Remove("positionsPanelRestoreId");
            return settings.Values.ToList();
        }
    }

    /// <summary>
    /// On every tick while a restore ID is pending, the saved panel is looked up by ID. When it is
    /// found and past Populated, the ID is cleared, which stops further lookups, and the panel is
    /// embedded. Until then the lookup repeats each tick.
    /// </summary>
    private void OnAsyncTimerEmbedded()
    {
        if (!string.IsNullOrEmpty(this.PositionsPanelRestoreId) && this.PluginState > PluginState.Populated)
        {
            Application.Instance.SendCommand(new ApplicationCommandGetPluginByID()
            {
                ID = this.PositionsPanelRestoreId,
                CallerPlugin = this,
                CommandCallback = (plugin) =>
                {
                    if (plugin != null && ((Plugin)plugin).PluginState > PluginState.Populated)
                    {
                        this.PositionsPanelRestoreId = null;
                        this.EmbedPositionsPanel(plugin);
                    }
                }
            });
        }

        if (!string.IsNullOrEmpty(this.OrdersPanelRestoreId) && this.PluginState > PluginState.Populated)
        {
            Application.Instance.SendCommand(new ApplicationCommandGetPluginByID()
            {
                ID = this.OrdersPanelRestoreId,
                CallerPlugin = this,
                CommandCallback = (plugin) =>
                {
                    if (plugin != null && ((Plugin)plugin).PluginState > PluginState.Populated)
                    {
                        this.OrdersPanelRestoreId = null;
                        this.EmbedOrdersPanel(plugin);
                    }
                }
            });
        }
    }

    /// <summary>
    /// A new orders panel is opened only when none is waiting to be restored. It is created far
    /// off-screen, at y -3000, and moved inside this panel on embedding. The three order-cancel
    /// buttons named in ExcludedButtonsList are left out.
    /// </summary>
    private void CreateOrdersPanel()
    {
        if (string.IsNullOrEmpty(this.OrdersPanelRestoreId))
        {
            var createPluginInitialInfo = new CreatePluginInitialInfo()
            {
                Bounds = new Rectangle(100, -3000, 165, 200),
            };

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "OrdersPanel",
                CreatePluginInitialInfo = createPluginInitialInfo,
                CommandCallback = this.EmbedOrdersPanel,
                Parameters = new PluginParameters()
                {
                    { "ExcludedButtonsList", new List<string>{"cancelDays", "cancelGTCs", "cancel"} },
                }
            });
        }
    }

    /// <summary>
    /// Takes ownership of the panel. Its data filter is limited to this underlier, and on the
    /// window thread it is reparented, stripped of its own chrome and given a tab that starts
    /// unselected. Any exception, including a plugin that is not a Plugin, is logged.
    /// </summary>
    private void EmbedOrdersPanel(IPlugin iPlugin)
    {
        if (iPlugin == null)
        {
            Core.Instance.Loggers.Log("Fail to assign " + iPlugin?.Name + " to " + Title, LoggingLevel.Error);
            return;
        }

        try
        {
            this.ordersPanel = iPlugin;
            ((Plugin)this.ordersPanel).DataObjectFilter = FilterTradingObjects;
            this.ordersPanel.Populate();

            var pluginName = string.Empty;
            var visibility = false;
            this.Window.Invoke(() =>
            {
                Application.Instance.SendCommand(new ApplicationCommandSetParent
                {
                    Plugin = this.ordersPanel,
                    Parent = this,
                });

                if (iPlugin is Plugin pluginIns)
                {
                    pluginIns.ControlBoxVisible = false;
                    pluginIns.HeaderVisible = false;
                    pluginIns.BorderVisible = false;
                    pluginIns.OnTitleChanged += this.Plugin_OnTitleChanged;
                    pluginName = pluginIns.TitleWithDetails;
                }

                ToolBarRendererGroupPanelItem tabItem = this.CreateTabItem(pluginName, iPlugin, visibility);
                this.tabsToolBarRenderer.AddItem(tabItem);
                this.tabsToolBarRenderer.BGisDirty();

                this.OnLayoutUpdated();
                // Selects the first tab in the strip, which is the positions tab when that panel
                // attached first, so the orders tab does not take the view.
                TabItem_OnMouseClick(this.tabsToolBarRenderer.Items[0]);
            });

            // Cached settings are applied after the window work has been invoked, using the list
            // the Settings setter kept for this moment.
            if (this.ordersPanelSettings != null)
            {
                this.ordersPanel.Settings = this.ordersPanelSettings;
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
    }

    private void CreatePositionsPanel()
    {
        if (string.IsNullOrEmpty(this.PositionsPanelRestoreId))
        {
            var createPluginInitialInfo = new CreatePluginInitialInfo()
            {
                Bounds = new Rectangle(100, -3000, 165, 200),
            };

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = nameof(OptionAnalyticsPositionsPanel),
                CreatePluginInitialInfo = createPluginInitialInfo,
                CommandCallback = this.EmbedPositionsPanel,
                Parameters = new PluginParameters()
            });
        }
    }

    /// <summary>
    /// Like EmbedOrdersPanel, but the panel also gets the processor and the current symbol, and its
    /// tab is created selected. The panel's header context menu is routed through this panel.
    /// Cached settings are applied inside the window-thread work.
    /// </summary>
    private void EmbedPositionsPanel(IPlugin iPlugin)
    {
        if (iPlugin == null)
        {
            Core.Instance.Loggers.Log("Fail to assign " + iPlugin?.Name + " to " + Title, LoggingLevel.Error);
            return;
        }

        try
        {
            this.positionsPanel = iPlugin as OptionAnalyticsPositionsPanel;
            this.positionsPanel.Processor = this.processor;
            this.positionsPanel.CurrentSymbol = this.CurrentSymbol;
            this.positionsPanel.DataObjectFilter = FilterTradingObjects;
            this.positionsPanel.Populate();
            this.positionsPanel.positionsTable.HeaderContextMenuReady += this.ShowHeaderContextMenu;

            var pluginName = string.Empty;
            var visibility = true;
            this.Window.Invoke(() =>
            {
                Application.Instance.SendCommand(new ApplicationCommandSetParent
                {
                    Plugin = this.positionsPanel,
                    Parent = this,
                });

                if (iPlugin is Plugin pluginIns)
                {
                    pluginIns.ControlBoxVisible = false;
                    pluginIns.HeaderVisible = false;
                    pluginIns.BorderVisible = false;
                    pluginIns.OnTitleChanged += this.Plugin_OnTitleChanged;
                    pluginName = pluginIns.TitleWithDetails;
                }

                ToolBarRendererGroupPanelItem tabItem = this.CreateTabItem(pluginName, iPlugin, visibility);
                this.tabsToolBarRenderer.AddItem(tabItem);
                this.tabsToolBarRenderer.BGisDirty();

                this.OnLayoutUpdated();
                if (this.positionsPanelSettings != null)
                {
                    this.positionsPanel.Settings = this.positionsPanelSettings;
                }
            });
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
    }

    /// <summary>
    /// Accepts trading objects whose symbol is the current trading symbol, such as a position on
    /// the underlier, or whose symbol's underlier is, such as an option position. Everything else
    /// is rejected, and so is every object when no symbol is set.
    /// </summary>
    private bool FilterTradingObjects(object dataObject)
    {
        if (dataObject is not ITradingObject tradingObject)
        {
            return false;
        }
        Symbol symbol = this.CurrentSymbol?.GetTradingSymbol() ?? this.CurrentSymbol;
        if (symbol == null)
        {
            return false;
        }

        if (tradingObject.Symbol == null)
        {
            return false;
        }

        if (symbol.Equals(tradingObject.Symbol))
        {
            return true;
        }

        if (tradingObject.Symbol.Underlier == null)
        {
            return false;
        }

        if (symbol.Equals(tradingObject.Symbol.Underlier))
        {
            return true;
        }

        return false;
    }

    #region ILinkable members

    public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;

    public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
    {
        add => this.GetService<LinkingPluginService>().LinkingStateChanged += value;
        remove => this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
    }

    #endregion ILinkable members

    private void SymbolController_OnDoDragDrop(object[] obj)
    {
        this.DoDragDrop(obj);
    }

    /// <summary>
    /// Adding ICurrentSymbol lets symbols dropped onto the panel be accepted as the new underlier.
    /// </summary>
    protected override List<Type> DragDropSupportedTypes
    {
        get
        {
            var types = base.DragDropSupportedTypes;
            types.Add(typeof(ICurrentSymbol));
            return types;
        }
    }
}
