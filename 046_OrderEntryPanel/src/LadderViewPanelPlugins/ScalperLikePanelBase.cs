/*
 * Hosts a scalper ladder control in a three-column window grid under a toolbar and a level1 bar,
 * and embeds a child order entry (OE) panel and a child Time & Sales (T&S) panel beside it.
 * Initialize builds the toolbar, the level1 bar and the services. When the plugin reaches
 * Initialized, new child panels are opened; if saved settings supplied child IDs, OnAsyncTimer
 * instead polls until those panels are ready and then embeds them. Trading actions are not
 * executed here: they reach the OE as action IDs through its shared "ExecuteAction" property.
 * Every visibility or settings change ends in OnLayoutUpdated, which recomputes margins and column
 * spans.
 */
using System;
using TradingPlatform.BusinessLayer.Utils; // IsNanOrDefault
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
// using TradingPlatform.PresentationLayer.Plugins.Resources; -- mdcontrol: Resources is a class in 007 (its Fonts are reached as Fonts)
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Level1Bar;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace LadderViewPanelPlugins
{
    /// <summary>
    /// Base class for Scalper based panels (Scalper and Footprint). Includes basic trading, settings and interface functionality
    /// </summary>
    public class ScalperLikePanelBase :
            Plugin,
            IGetOrderParameters,
            ISymbolsMappingDependency,
            IScalperHotKeyBaseHandler,
            ILinkable,
            ILinkingArgumentProvider,
            ILinkingArgumentHandler
    {
        #region Constants

        /// <summary>
        /// Height of level1 panel
        /// </summary>
        private const int LEVEL1_BLOCK_HEIGHT = 45;

        /// <summary>
        /// Default ratio of the grid columns
        /// </summary>
        private const double VKOEF_SPLITTER_DEFAULT = 2d;

        /// <summary>
        /// Maximum number of grid columns
        /// </summary>
        private const int MAX_COLUMNS_COUNT = 3;

        #endregion

        #region Fields

        /// <summary>
        /// Toolbar container
        /// </summary>
        protected ToolBarRenderer ToolBarRenderer;

        /// <summary>
        /// ScalperControl instance
        /// </summary>
        protected ScalperControlBase ScalperControlBase;

        /// <summary>
        /// Symbol search renderer
        /// </summary>
        protected ToolBarRendererSymbolItem SymbolController;

        /// <summary>
        /// Blocking mouse tradings
        /// </summary>
        protected ToolBarRendererButtonItem LockMouseTradingButtonViewController;

        /// <summary>
        /// Enable trading by keys
        /// </summary>
        protected ToolBarRendererButtonItem enabledKeyBoardTradingButtonItem;

        /// <summary>
        /// Show our quotation panel
        /// </summary>
        protected ToolBarRendererButtonItem ShowOeBtnController;

        /// <summary>
        /// Open Time and Sales
        /// </summary>
        protected ToolBarRendererButtonItem ShowTsBtnController;

        /// <summary>
        /// Level1BarManager instance
        /// </summary>
        protected Level1BarManager level1BarManager;

        /// <summary>
        /// Splitter between OE and CA
        /// </summary>
        protected INativeControl verticalSplitter;

        /// <summary>
        /// Observer of the data delay
        /// </summary>
        private DataLatencyObserver dataLatencyObserver;

        #endregion

        #region Properties

        #region Symbol and account

        /// <summary>
        /// Access to the current symbol
        /// </summary>
        public override Symbol CurrentSymbol
        {
            // Returns the backing field, so a symbol assigned before Initialize creates the
            // selector can still be read back.
            get
            {
                return currentSymbol;
            }

            set
            {
                // The field is written before the null check, so an early assignment is kept even
                // though nothing else can be updated yet.
                currentSymbol = value;

                if (SymbolController == null)
                {
                    return;
                }

                // Reassigning the symbol the selector already holds is skipped, except for index
                // symbols, which are pushed to the selector again even when equal.
                if (SymbolController.CurrentSymbol == value &&
                    SymbolController.CurrentSymbol.SymbolType != SymbolType.Index)
                {
                    return;
                }

                // The latency observer follows the symbol only on this path; after either early
                // return above it keeps its previous symbol.
                SymbolController.CurrentSymbol = value;
                if (dataLatencyObserver != null)
                {
                    dataLatencyObserver.CurrentSymbol = value;
                }
            }
        }

        /// <summary>
        /// Backing field for CurrentSymbol. SymbolController_ValueChanged also writes it directly,
        /// bypassing the setter, so the selector's own value is not pushed back into it.
        /// </summary>
        private Symbol currentSymbol;


        /// <summary>
        /// Access to the current account
        /// </summary>
        public override Account CurrentAccount
        {
            // Prefers the account assigned to this panel and falls back to the embedded OE's
            // account, so the result is null only when both are missing.
            get => currentAccount ??
                       (oePlugin as ICurrentAccount)?.CurrentAccount;

            set
            {
                // Pushes the new account to the OE, then the scalper control, then the button
                // state and the linking service. ScalperControlBase is dereferenced without a
                // check, so it must already exist.
                currentAccount = value;
                if (oePlugin is ICurrentAccount oeAccountPlugin)
                {
                    oeAccountPlugin.CurrentAccount = value;
                }


                ScalperControlBase.Account = value;
                // Runs after the scalper control has received the account, because
                // UpdateTradingEnability reads that control's IsTradingAllowed.
                UpdateTradingEnability();

                // Publishes through the getter rather than the raw value, so assigning null links
                // the OE's account if it has one.
                this.PublishLinking(LinkingScope.Account, this.CurrentAccount);
            }
        }

        private Account currentAccount;

        #endregion

        /// <summary>
        /// Level 1 panel visibility
        /// </summary>
        protected bool Level1PanelVisible
        {
            get { return this.level1BarManager.Visible; }
            set
            {
                this.level1BarManager.Visible = value;
                // The relayout is marshalled onto the window's thread; the level1 bar's height
                // enters the ladder's top margin there.
                this.Window.Invoke(OnLayoutUpdated);
            }
        }

        /// <summary>
        /// Toolbar visibility
        /// </summary>
        protected bool ShowToolbar
        {
            get
            {
                return showToolbar;
            }

            set
            {
                // An unchanged value returns early, so restoring the same setting again does not
                // trigger a relayout.
                if (showToolbar == value)
                {
                    return;
                }
                showToolbar = value;

                // The renderer is null before Initialize. The flag is still stored, and
                // OnLayoutUpdated later reads it for the 30-pixel toolbar offset.
                if (ToolBarRenderer != null)
                {
                    ToolBarRenderer.Visible = value;
                }

                Window.Invoke(OnLayoutUpdated);
            }
        }
        /// <summary>
        /// Defaults to visible, so a panel restored without a ShowToolbar item keeps its toolbar.
        /// </summary>
        private bool showToolbar = true;

        /// <summary>
        /// Path to OE component
        /// </summary>
        protected virtual string OESendingSource => null;

        /// <summary>
        /// Renderer responsible for implementing interface functions in the new style
        /// </summary>
        public IFormattedValueProvider FormattedValueProvider { get; private set; }
        #endregion

        #region Overrides

        #region ICustomizable      

        /// <summary>
        /// Short panel name
        /// </summary>
        public string PluginShortName => this.PluginInfo?.ShortName;

        /// <summary>
        /// Panel Settings
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                // Builds a new list on each call: base items, hidden child IDs, host flags, the
                // scalper control's items, and the child panels' settings wrapped in named groups.
                // The named groups let the setter route each group back to its owner.
                IList<SettingItem> settings = base.Settings;

                //Here we save the unique ID of our connected components to use it when restoring the settings panel.
                string oeId = null;
                // A live OE's ID takes priority. Otherwise a still-pending restore ID is written
                // out again, so saving before the OE has been found keeps the link.
                if (oePlugin != null)
                {
                    oeId = oePlugin.ID;
                }
                else if (!string.IsNullOrEmpty(this.RestoreOeId))
                {
                    oeId = this.RestoreOeId;
                }
                settings.Add(new SettingItemString("oeID", oeId) { VisibilityMode = VisibilityMode.HiddenWithReset });

                // The order entry switch is visible only while the scalper control allows trading;
                // otherwise it is stored with the hidden mode.
                settings.Add(new SettingItemBoolean("ShowOE", ShowOe)
                {
                    Text = loc._("Show order entry"),
                    VisibilityMode = ScalperControlBase.IsTradingAllowed ? VisibilityMode.Visible : VisibilityMode.HiddenWithReset,
                    SortIndex = 10
                });

                // Same fallback as for the OE: the live T&S ID first, then the pending restore ID.
                string tsId = null;
                if (tsPlugin != null)
                {
                    tsId = tsPlugin.ID;
                }
                else if (!string.IsNullOrEmpty(TSPluginRestoreId))
                {
                    tsId = TSPluginRestoreId;
                }
                settings.Add(new SettingItemString("TimeSalesRestoreId", tsId) { VisibilityMode = VisibilityMode.HiddenWithReset });

                settings.Add(new SettingItemBooleanSwitcher("ShowTS", ShowTS)
                {
                    Text = loc._("Visible"),
                    SortIndex = 0
                });

                // The scalper control's items are added flat rather than grouped, which is why the
                // setter passes the whole incoming list to ScalperControlBase.Settings.
                if (ScalperControlBase != null)
                {
                    settings.AddRange(ScalperControlBase.Settings);
                }

                settings.Add(new SettingItemBoolean("ShowToolbar", ShowToolbar, 50) { Text = loc._("Show toolbar") });

                // Taken from OeQuantity, which reads 0 while no OE is embedded.
                settings.Add(new SettingItemDouble("OEQuantity", this.OeQuantity, 70) { VisibilityMode = VisibilityMode.HiddenWithReset });

                settings.Add(new SettingItemGroup("FormattedValueProviderSI", FormattedValueProvider.GetSettings(10)));

                // Each expanded OE setting that is Visible and has no relation of its own is tied
                // to ShowOE being true. Items that already carry a relation keep it.
                if (oePlugin != null)
                {
                    var oeSettings = oePlugin.Settings;
                    var oeEnabilityRelation = new SettingItemRelationEnability("ShowOE", true);
                    var expandedOeSettings = oeSettings.ExpandGroups();
                    if (expandedOeSettings != null)
                    {
                        foreach (var oeSetting in expandedOeSettings)
                        {
                            if (oeSetting.VisibilityMode == VisibilityMode.Visible)
                            {
                                if (oeSetting.Relation == null)
                                {
                                    oeSetting.Relation = oeEnabilityRelation;
                                }
                            }
                        }
                    }
                    // The relations are set on the expanded items, but the unexpanded oeSettings
                    // list is what goes into the group.
                    settings.Add(new SettingItemGroup("oeSettings", oeSettings));
                }

                // Any exception while reading the T&S settings is swallowed, so the rest of the
                // list is still returned.
                try
                {
                    if (tsPlugin != null)
                    {
                        var tsSettings = tsPlugin.Settings;
                        // The T&S's own formatting and title items are hidden, so the host's
                        // FormattedValueProviderSI group is the one offered.
                        if (tsSettings.TryGetItemByName("FormattedValueProviderSI", out var item))
                        {
                            item.VisibilityMode = VisibilityMode.HiddenWithReset;
                        }

                        if (tsSettings.TryGetItemByName("CustomTitle", out item))
                        {
                            item.VisibilityMode = VisibilityMode.HiddenWithReset;
                        }

                        // Renumbers the T&S items from 100 so they sort after the host's items;
                        // for example, three items get 100, 101 and 102.
                        int index = 100;
                        foreach (var setting in tsSettings)
                        {
                            setting.SortIndex = index++;
                        }

                        settings.Add(new SettingItemGroup("tsSettings", tsSettings));
                    }
                }
                catch
                {
                }

                // Dereferences level1BarManager unconditionally, so this getter needs Initialize
                // to have run.
                settings.Add(new SettingItemGroup("Level1BarSettings", level1BarManager.Settings));

                try
                {
                    double size = 2;
                    // Saves the grid ratio as (OE window width + scalper width) / T&S window
                    // width; for example, (113 + 287) / 200 gives 2.0. If a panel is missing, the
                    // catch leaves vKoef out of the list.
                    size = (Convert.ToDouble(oePlugin.Window.Size.Width) + Convert.ToDouble(ScalperControlBase.Width)) / tsPlugin.Window.Size.Width;
                    settings.Add(new SettingItemDouble("vKoef", size) { VisibilityMode = VisibilityMode.HiddenWithReset, });
                }
                catch
                {
                }

                return settings;
            }
            set
            {
                try
                {
                    // Base settings are applied first. The scalper control then gets
                    // CurrentAccount if it has no account or its account name differs.
                    base.Settings = value;
                    if (ScalperControlBase.Account == null || (CurrentAccount != null && CurrentAccount.Name != ScalperControlBase.Account.Name))
                    {
                        ScalperControlBase.Account = CurrentAccount;
                    }
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }

                try
                {
                    // In its own try block, so a failure in the base or account step does not stop
                    // the scalper control from receiving its settings.
                    ScalperControlBase.Settings = value;
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }

                // Wraps the list for lookup by name. Each item below is applied only when present,
                // so a partial list leaves the remaining state untouched.
                var settings = new SettingsHolder(value);

                //oeID
                if (settings.TryGetValue("oeID", out var setting))
                {
                    // The child IDs are only recorded here; OnAsyncTimer later finds those panels
                    // and embeds them.
                    RestoreOeId = (string)setting.Value;
                }

                //TimeSalesRestoreId
                if (settings.TryGetValue("TimeSalesRestoreId", out setting))
                {
                    this.TSPluginRestoreId = (string)setting.Value;
                }

                //FormattedValueProviderSI
                if (settings.TryGetValue("FormattedValueProviderSI", out setting))
                {
                    if (setting?.Value is IList<SettingItem> fvpSettings)
                    {
                        FormattedValueProvider.Settings = fvpSettings;
                    }
                }

                //ShowOE
                if (settings.TryGetValue("ShowOE", out setting))
                {
                    // Goes through the ShowOe setter, which updates the toolbar button and the OE
                    // window.
                    this.ShowOe = (bool)setting.Value;
                }

                //ShowTS
                if (settings.TryGetValue("ShowTS", out setting))
                {
                    this.ShowTS = (bool)setting.Value;
                }

                //Toolbar
                if (settings.TryGetValue("ShowToolbar", out setting))
                {
                    this.ShowToolbar = (bool)setting.Value;
                }

                //OEQuantity
                if (settings.TryGetValue("OEQuantity", out setting))
                {
                    // Forwarded to an embedded OE, and also cached so EmbedOe can apply it when
                    // the OE arrives later.
                    this.OeQuantity = (double)setting.Value;
                }

                //oeSettings
                if (settings.TryGetValue("oeSettings", out setting))
                {
                    if (setting.Value is IList<SettingItem> oeSettings)
                    {
                        // With no OE yet, the list is kept and applied by EmbedOe; otherwise it is
                        // applied at once.
                        if (oePlugin == null)
                        {
                            this.oeSettings = oeSettings;
                        }
                        else
                        {
                            oePlugin.Settings = oeSettings;
                            //If the settings of the connected component contain settings that require readjustment of the panel (for example, moving the OE to another position),
                            //then we update the panel settings
                            if (oeSettings.GetItemByName("slimMode") != null || oeSettings.GetItemByName(SHARED_ALIGNMENT_NAME) != null) // slimMode or Alignment
                            {
                                Window.Invoke(OnLayoutUpdated);
                            }
                        }
                    }
                }

                //tsSettings
                if (settings.TryGetValue("tsSettings", out setting))
                {
                    if (setting.Value is IList<SettingItem> tsSettings)
                    {
                        if (tsPlugin == null)
                        {
                            // Same deferral as for the OE: EmbedTS applies the stored list.
                            this.tsSettings = tsSettings;
                        }
                        else
                        {
                            tsPlugin.Settings = tsSettings;
                        }
                    }
                }

                //Level1BarSettings
                if (settings.TryGetValue("Level1BarSettings", out setting))
                {
                    if (setting.Value is IList<SettingItem> level1Settings)
                    {
                        level1BarManager.Settings = level1Settings;
                        // Relayout so the ladder's top margin follows the bar's possibly changed
                        // PanelHeight.
                        Window.Invoke(OnLayoutUpdated);
                    }
                }

                try
                {
                    // vKoef is applied last and rebuilds the grid from the saved ratio; a missing
                    // or malformed item is ignored by the catch.
                    if (value.GetItemByName("vKoef") is SettingItemDouble item)
                    {
                        ReinitializeGridStructure((double)item.Value);
                    }
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Settings that need to be reset after cloning the panel
        /// </summary>
        public override IList<SettingItem> SettingsToLayout
        {
            get
            {
                // Drops the child IDs from layout copies. RestoreOeId and TSPluginRestoreId then
                // stay unset, so CreateOe and CreateTS open new child panels instead of claiming
                // the source panel's ones.
                var list = new SettingsHolder(base.SettingsToLayout);
                list.Remove("oeID");
                list.Remove("TimeSalesRestoreId");
                return list.Values.ToList();
            }
        }

        protected override IList<SettingItem> FilterSettingsForDublicate(IList<SettingItem> settings)
        {
            // Same removal for a duplicated panel, applied after the base filter.
            settings = base.FilterSettingsForDublicate(settings);
            var list = new SettingsHolder(settings);
            list.Remove("oeID");
            list.Remove("TimeSalesRestoreId");
            return list.Values.ToList();
        }

        /// <summary>
        /// Settings that are available for adding to a symbol and used in a portfolio grid
        /// </summary>
        public override IList<SettingItem> SettingsForSymbol
        {
            get
            {
                // Built from the full Settings getter: the ModelSettings group is narrowed to its
                // two tick size items, then top-level OEQuantity and OEtif are added if present.
                // Any exception is logged and an empty list returned.
                try
                {
                    var ret = new List<SettingItem>();
                    var settings = Settings;
                    if (settings.GetItemByName("ModelSettings") is SettingItemGroup founded)
                    {
                        founded.Value = (founded.Value as List<SettingItem>).Where(si => si.Name == "UseCustomTickSize" || si.Name == "CustomTickSize").ToList();
                        ret.Add(founded);
                    }

                    ret.AddRange(settings.Where(si => si.Name == "OEQuantity" || si.Name == "OEtif").ToList());
                    return ret;
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                    return new List<SettingItem>();
                }
            }
        }

        #endregion

        /// <summary>
        /// Each hotkey handler forwards a fixed action ID to the OE only when trading is allowed
        /// and keyboard trading is active. Otherwise the key is silently ignored; with no OE
        /// embedded, InvokeOeTradingOperation does nothing.
        /// </summary>
        void IScalperHotKeyBaseHandler.SellMarket()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("sell_mkt");
            }
        }

        void IScalperHotKeyBaseHandler.SellBid()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("sell_bid");
            }
        }

        void IScalperHotKeyBaseHandler.SellAsk()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("sell_ask");
            }
        }

        void IScalperHotKeyBaseHandler.BuyMarket()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("buy_mkt");
            }
        }

        void IScalperHotKeyBaseHandler.BuyBid()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("buy_bid");
            }
        }

        void IScalperHotKeyBaseHandler.BuyAsk()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("buy_ask");
            }
        }

        /// <summary>
        /// Cancel, close, flatten and reverse commands travel the same way; what each ID does is
        /// decided by the OE.
        /// </summary>
        void IScalperHotKeyBaseHandler.CancelAllOrders()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancelorders");
            }
        }

        /// <summary>
        /// Cancel all orders on Buy side
        /// </summary>
        void IScalperHotKeyBaseHandler.CancelBuyOrders()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancelbuy");
            }
        }

        void IScalperHotKeyBaseHandler.CancelNearBuyOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancel_near_buy");
            }
        }

        /// <summary>
        /// The nearest Buy limit orders should be closed.
        /// </summary>
        void IScalperHotKeyBaseHandler.CancelNearBuyLimitOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancel_near_buy_limit");
            }
        }

        /// <summary>
        /// The nearest Buy stop orders should be closed.
        /// </summary>
        void IScalperHotKeyBaseHandler.CancelNearBuyStopOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancel_near_buy_stop");
            }
        }

        void IScalperHotKeyBaseHandler.CancelFarBuyOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancel_far_buy");
            }
        }

        /// <summary>
        /// The most remote Buy orders should be closed.
        /// </summary>
        void IScalperHotKeyBaseHandler.CancelFarBuyLimitOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancel_far_buy_limit");
            }
        }

        /// <summary>
        /// The most remote Buy stop orders should be closed.
        /// </summary>
        void IScalperHotKeyBaseHandler.CancelFarBuyStopOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancel_far_buy_stop");
            }
        }

        void IScalperHotKeyBaseHandler.CancelSellOrders()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancelsell");
            }
        }

        void IScalperHotKeyBaseHandler.CancelNearSellOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancel_near_sell");
            }
        }

        /// <summary>
        /// The nearest sell limit orders should be closed.
        /// </summary>
        void IScalperHotKeyBaseHandler.CancelNearSellLimitOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancel_near_sell_limit");
            }
        }

        /// <summary>
        /// The nearest sell stop orders should be closed.
        /// </summary>
        void IScalperHotKeyBaseHandler.CancelNearSellStopOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancel_near_sell_stop");
            }
        }

        void IScalperHotKeyBaseHandler.CancelFarSellOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancel_far_sell");
            }
        }

        /// <summary>
        /// The most remote limit orders to sell must be closed.
        /// </summary>
        void IScalperHotKeyBaseHandler.CancelFarSellLimitOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancel_far_sell_limit");
            }
        }

        /// <summary>
        /// The most remote sell stop orders should be closed.
        /// </summary>
        void IScalperHotKeyBaseHandler.CancelFarSellStopOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancel_far_sell_stop");
            }
        }

        /// <summary>
        /// Close all open positions
        /// </summary>
        void IScalperHotKeyBaseHandler.CloseAllPositions()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("closepositions");
            }
        }

        void IScalperHotKeyBaseHandler.Flatten()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("flatten");
            }
        }

        void IScalperHotKeyBaseHandler.ReversePosition()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("reverse");
            }
        }

        void IScalperHotKeyBaseHandler.ReverseAndCancel()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("reverseandcancel");
            }
        }

        void IScalperHotKeyBaseHandler.BreakEven()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("break_even");
            }
        }

        void IScalperHotKeyBaseHandler.AdjustSlTp()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("adjust_sl_tp");
            }
        }

        void IScalperHotKeyBaseHandler.CancelLimitOrders()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancellimit");
            }
        }

        void IScalperHotKeyBaseHandler.CancelStopOrder()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("cancelstop");
            }
        }

        /// <summary>
        /// Enable or disable the ability to trade through hotkeys
        /// </summary>
        public void ToggleKeyboardTrading()
        {
            // Keyboard trading can be switched only while trading is allowed; otherwise the call
            // does nothing.
            if (ScalperControlBase.IsTradingAllowed)
            {
                ScalperControlBase.IsKeyBoardTradingActive = !ScalperControlBase.IsKeyBoardTradingActive;
            }
        }

        /// <summary>
        /// Show or hide order entry panel
        /// </summary>
        public void ToggleTradingToolbar()
        {
            // Goes through ShowOe, so the toolbar button and the OE window follow the new state.
            ShowOe = !ShowOe;
        }

        void IScalperHotKeyBaseHandler.MatchQuantityToPositionSize()
        {
            if (ScalperControlBase.IsTradingAllowed && ScalperControlBase.IsKeyBoardTradingActive)
            {
                InvokeOeTradingOperation("matchQtyToPositionSize");
            }
        }

        /// <summary>
        ///  Initialize panel when it is opened
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            // The grid is built before the splitter, which goes in column 1 and stays hidden until
            // T&S is shown.
            ReinitializeGridStructure();
            verticalSplitter = Window.CreateSplitterControl(NativeSplitterType.Column);
            verticalSplitter.Layout.Column = 1;
            verticalSplitter.Layout.Margin = new NativeThickness(0, 0, 0, 0);
            verticalSplitter.Layout.Visible = false;

            SymbolController = new ToolBarRendererSymbolItem();
            SymbolController.ValueChanged += SymbolController_ValueChanged;
            SymbolController.OnDoDragDrop += SymbolController_OnDoDragDrop;
            SymbolController.Padding = 5;

            // Starts active. Its state changes reach UpdateDelayState through
            // DataLatencyObserver_OnStateChanged.
            dataLatencyObserver = new DataLatencyObserver() { IsActive = true };
            dataLatencyObserver.OnStateChanged += DataLatencyObserver_OnStateChanged;

            // Created before the level1 bar, which is given the same provider, and before any
            // Settings call, since both accessors dereference it.
            FormattedValueProvider = new FormattedValueProvider();

            LockMouseTradingButtonViewController = new ToolBarRendererButtonItem()
            {
                Width = 20,
                Height = 20,
                Glyph = "\uE903",
                GlyphFont = Resources.Fonts.IconsFont16,
                Mode = ToolBarRendererImageButtonItemMode.Toggle,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Center,
                Padding = 5
            };

            LockMouseTradingButtonViewController.OnMouseClick += LockMouseTradingButtonViewController_Click;


            enabledKeyBoardTradingButtonItem = new ToolBarRendererButtonItem
            {
                Width = 20,
                Height = 20,
                Glyph = "\uE971",
                GlyphFont = Resources.Fonts.IconsFont16,
                Mode = ToolBarRendererImageButtonItemMode.Toggle,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Center,
                Padding = 5
            };

            enabledKeyBoardTradingButtonItem.OnMouseClick += EnabledKeyBoardTradingButtonItem_Click;

            ShowOeBtnController = new ToolBarRendererButtonItem()
            {
                Width = 20,
                Height = 20,
                Glyph = "\uE962",
                GlyphFont = Resources.Fonts.IconsFont16,
                Mode = ToolBarRendererImageButtonItemMode.Toggle,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Center,
                Padding = 5
            };
            ShowOeBtnController.OnMouseClick += ShowOeBtnController_Click;
            // Set only after its button exists, because SetOeVisibility writes the button's
            // Checked state. The toolbar does not exist yet, so its refresh is skipped by the
            // null-conditional.
            ShowOe = true;

            ShowTsBtnController = new ToolBarRendererButtonItem()
            {
                Width = 20,
                Height = 20,
                Glyph = "\uE98E",
                GlyphFont = Resources.Fonts.IconsFont16,
                Mode = ToolBarRendererImageButtonItemMode.Toggle,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Center,
                Padding = 5
            };
            ShowTsBtnController.OnMouseClick += ShowTsBtnController_Click;
            // Same ordering rule for T&S: ShowTS needs ShowTsBtnController to exist first.
            ShowTS = false;

            // Trading status changes re-run UpdateTradingEnability; Dispose detaches this handler.
            Core.Instance.OnTradingStatusChanged += Instance_TradingLockedStatusChanged;

            ToolBarRenderer = new ToolBarRenderer(Window);
            ToolBarRenderer.AddItem(SymbolController);
            ToolBarRenderer.AddItem(LockMouseTradingButtonViewController);
            ToolBarRenderer.AddItem(enabledKeyBoardTradingButtonItem);
            ToolBarRenderer.AddItem(ShowOeBtnController);
            ToolBarRenderer.AddItem(ShowTsBtnController);
            // The toolbar and caption span all three grid columns, above the ladder, splitter and
            // T&S.
            ToolBarRenderer.Layout.ColumnSpan = 3;
            CaptionRenderer.Layout.ColumnSpan = 3;

            level1BarManager = new Level1BarManager(Window)
            {
                FormattedValueProvider = this.FormattedValueProvider
            };
            level1BarManager.Initialize();
            // The level1 bar can open the host's settings page and can request a relayout, which
            // is marshalled onto the window's thread.
            level1BarManager.OpenSettings = () => ShowPanelSettings("Level1 bar");
            level1BarManager.LayoutUpdateRequest = () => Window.Invoke(OnLayoutUpdated);

            // The scalper control is created elsewhere; when present, it gets its no-data glyph
            // and row 1 here.
            if (ScalperControlBase != null)
            {
                ScalperControlBase.NoDataGlyph = "\uE903";
                ScalperControlBase.Layout.Row = 1;
            }

            // Set again now that the toolbar exists, so the toolbar's background refresh runs this
            // time.
            ShowTS = false;

            this.RegisterService<SymbolsMappingPluginService>();
            // Linking is limited to the symbol, account and order parameter scopes.
            this.RegisterService<LinkingPluginService>(s =>
            {
                s.AllowedScopes = new[] { LinkingScope.Symbol, LinkingScope.Account, LinkingScope.OrderParameters };
            });
        }

        /// <summary>
        /// Initializing the panel after related visual components have been created
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Button enablement is refreshed before the selector and the scalper control populate;
            // ScalperControlBase must exist here.
            UpdateTradingEnability();

            SymbolController?.Populate();
            ScalperControlBase.Populate();
            Localize();
        }



        /// <summary>
        /// Update settings
        /// </summary>
        public override void UpdateSettings()
        {
            base.UpdateSettings();

            // Reads application-wide values by name and casts them directly. The volume
            // abbreviation flag is copied to the volume profile utilities, the level1 bar and the
            // scalper renderer.
            VolumeProfileUtils.AbbreviateVolume
                   = level1BarManager.AbrreviateVolumes
                   = (bool)Application.Instance.Settings.GetSettingValue("AbbreviateVolumes");

            dataLatencyObserver.DataLatencyLimitMs = (int)Application.Instance.Settings.GetSettingValue("DataLatencyLimitMs");
            ScalperRendererBase.AbbreviateVolumes = (bool)Application.Instance.Settings.GetSettingValue("AbbreviateVolumes");
        }

        /// <summary>
        /// Refresh layout
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            // The ladder's top offset is the toolbar (30 px when shown) plus the level1 bar's
            // height when that bar is visible.
            var actualHeaderHeight = level1BarManager.Visible ? level1BarManager.PanelHeight : 0;
            var toolbarHeight = ShowToolbar ? 30 : 0;

            var oeWidth = ShowOe ? OeWidth : 0;

            // Without T&S the ladder spans all three columns; with T&S it keeps column 0, and the
            // splitter and T&S take columns 1 and 2.
            var columnCount = !ShowTS ? 3 : 1;

            double tsMargin = ShowTS ? 0 : NonClientMargin.Right;
            // OeAlignment 0 reserves the OE width on the left, 1 on the right. For example, with
            // the OE shown, alignment 1, width 113 and T&S hidden, leftMargin is
            // NonClientMargin.Left and rightMargin is NonClientMargin.Right + 113. With T&S shown,
            // the right base becomes 0.
            var leftMargin = !showOe ? NonClientMargin.Left : OeAlignment == 0 ? NonClientMargin.Left + oeWidth : NonClientMargin.Left;
            var rightMargin = !showOe ? tsMargin : OeAlignment == 1 ? tsMargin + oeWidth : tsMargin;

            if (ScalperControlBase != null && level1BarManager != null)
            {
                // Leaves a 2-pixel gap under a visible level1 bar.
                ScalperControlBase.TopMargin = level1BarManager.Visible ? 2 : 0;
                ScalperControlBase.Layout.ColumnSpan = columnCount;
                ScalperControlBase.Layout.Margin = new NativeThickness(leftMargin,
                                                                           NonClientMargin.Top + toolbarHeight + actualHeaderHeight,
                                                                           rightMargin,
                                                                           NonClientMargin.Bottom);
            }

            if (verticalSplitter != null)
            {
                verticalSplitter.Layout.Visible = ShowTS;
                verticalSplitter.Layout.Margin = new NativeThickness(0,
                                               NonClientMargin.Top,
                                               0,
                                               NonClientMargin.Bottom);
            }

            // The OE spans the same columns as the ladder and is pinned to its side. Its top is
            // offset only by the toolbar, so it runs beside the level1 bar rather than below it.
            if (oePlugin?.Window?.Layout != null)
            {
                oePlugin.Window.Layout.ColumnSpan = columnCount;

                var oeLeftMargin = OeAlignment == 0 ? NonClientMargin.Left : 0;
                var oeRightMargin = OeAlignment == 1 ? tsMargin : 0;


                oePlugin.Window.Layout.HorizontalAlignment = OeAlignment == 0 ? NativeHorizontalAlignment.Left : NativeHorizontalAlignment.Right;
                oePlugin.Window.Layout.Margin = new NativeThickness(oeLeftMargin,
                                                                         NonClientMargin.Top + toolbarHeight,
                                                                         oeRightMargin,
                                                                         NonClientMargin.Bottom);
            }

            if (ToolBarRenderer != null)
            {
                ToolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                ToolBarRenderer.Layout.Margin = this.NonClientMargin;
                ToolBarRenderer.Layout.Height = 30;
                ToolBarRenderer.Padding = new NativeThickness(5, 5, 5, 0);
                ToolBarRenderer.Layout.ColumnSpan = 3;
            }

            if (tsPlugin?.Window?.Layout != null)
            {
                // T&S sits in column 2, below the toolbar, with the window's right margin.
                tsPlugin.Window.Layout.Column = 2;
                tsPlugin.Window.Layout.Margin = new NativeThickness(0,
                                                                         NonClientMargin.Top + toolbarHeight,
                                                                         NonClientMargin.Right,
                                                                         NonClientMargin.Bottom);
            }

            // The level1 bar gets the ladder's horizontal margins and column span, so it lines up
            // directly above the ladder.
            this.level1BarManager?.OnLayoutUpdated(new NativeThickness(leftMargin,
                                                                            NonClientMargin.Top + toolbarHeight,
                                                                            rightMargin,
                                                                            NonClientMargin.Bottom),
                                                                            columnCount, actualHeaderHeight);
        }

        /// <summary>
        /// Localizing panel
        /// </summary>
        public override void Localize()
        {
            base.Localize();

            LockMouseTradingButtonViewController.Tooltip = loc._("Lock mouse trading");
            enabledKeyBoardTradingButtonItem.Tooltip = loc._("Lock trading hotkeys");
            ShowOeBtnController.Tooltip = loc._("Order entry");
            ShowTsBtnController.Tooltip = loc._("Time & Sales");

            // Both child renderers are dereferenced without checks, so Localize expects Initialize
            // to have created them.
            ScalperControlBase.Localize();
            level1BarManager.Localize();
        }

        /// <summary>
        /// Applying the selected theme
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            level1BarManager?.OnThemeChanged();
        }

        /// <summary>
        /// Redrawing periodic update
        /// </summary>
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();

            ScalperControlBase?.OnTimerTick();
            level1BarManager?.OnTimerTick();
            if (ScalperControlBase != null)
            {
                // Copied on every tick, so the level1 bar keeps following the scalper control's
                // font.
                level1BarManager.DefaultFont = ScalperControlBase.DefaultFont;
            }

            // While a restore ID is pending and this plugin is past Initialized, the application
            // is asked on every tick for the panel with that ID.
            if (!string.IsNullOrEmpty(this.RestoreOeId) && this.PluginState > PluginState.Initialized)
            {
                Application.Instance.SendCommand(new ApplicationCommandGetPluginByID
                {
                    ID = this.RestoreOeId,
                    CallerPlugin = this,
                    CommandCallback = (p) =>
                    {
                        // The ID is cleared only once the found panel is past Initialized; until
                        // then the lookup repeats on later ticks.
                        if (p != null && ((Plugin)p).PluginState > PluginState.Initialized)
                        {
                            this.RestoreOeId = null;

                            // Embedding is queued asynchronously onto the window's thread, since
                            // the callback may arrive elsewhere.
                            Window.InvokeAsync(() =>
                            {
                                EmbedOe(p);
                                return true;
                            });
                        }
                    }
                });
            }

            if (!string.IsNullOrEmpty(this.TSPluginRestoreId) && this.PluginState > PluginState.Initialized)
            {
                // Same polling for the T&S panel, using its own restore ID and EmbedTS.
                Application.Instance.SendCommand(new ApplicationCommandGetPluginByID
                {
                    ID = this.TSPluginRestoreId,
                    CallerPlugin = this,
                    CommandCallback = (p) =>
                    {
                        if (p != null && ((Plugin)p).PluginState > PluginState.Initialized)
                        {
                            this.TSPluginRestoreId = null;

                            Window.InvokeAsync(() =>
                            {
                                EmbedTS(p);
                                return true;
                            });
                        }
                    }
                });
            }
        }

        /// <summary>
        /// Freeing the plugin initially created resources
        /// </summary>
        public override void Dispose()
        {
            // Releases the level1 bar and the latency observer, disposes and clears the scalper
            // control, then detaches toolbar, OE and trading status handlers before the base
            // disposes.
            level1BarManager?.Dispose();

            if (dataLatencyObserver != null)
            {
                dataLatencyObserver.OnStateChanged -= DataLatencyObserver_OnStateChanged;
                dataLatencyObserver.Dispose();
            }

            if (ScalperControlBase != null)
            {
                ScalperControlBase.Dispose();
                ScalperControlBase = null;
            }

            if (ShowTsBtnController != null)
            {
                ShowTsBtnController.OnMouseClick -= ShowTsBtnController_Click;
            }

            oePlugin?.UnSubscribeEvent(nameof(OrderEntryPluginEvent.SelectedSymbolChanged), OnOESymbolChanged);
            oePlugin?.UnSubscribeEvent(nameof(OrderEntryPluginEvent.SelectedAccountChanged), OnAccountChanged);
            oePlugin?.UnSubscribeEvent(nameof(OrderEntryPluginEvent.OrderParametersChanged), OnOrderParametersChanged);
            Core.Instance.OnTradingStatusChanged -= Instance_TradingLockedStatusChanged;

            base.Dispose();
        }

        protected override List<Type> DragDropSupportedTypes
        {
            get
            {
                var result = base.DragDropSupportedTypes;
                // Symbol and account providers can be dropped on the panel in addition to the base
                // types.
                result.Add(typeof(ICurrentSymbol));
                result.Add(typeof(ICurrentAccount));

                return result;
            }
        }

        #region Hot keys

        /// <summary>
        /// Handling key clicks
        /// </summary>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // The scalper control gets the first chance at a key; if it reports the key handled,
            // nothing else sees it.
            if (ScalperControlBase?.ProcessKeyDown(ev) == true)
            {
                return;
            }

            base.OnKeyDown(ev);

            if (!ev.Handled && ShowOe && oePlugin != null)
            {
                // Unhandled digit keys, top-row or numpad, are forwarded to a visible OE.
                if ((ev.Key >= NativeKey.D0 && ev.Key <= NativeKey.D9) ||
                    (ev.Key >= NativeKey.NumPad0 && ev.Key <= NativeKey.NumPad9))
                {
                    oePlugin.OnKeyDown(ev);
                }
            }
        }

        #endregion

        /// <summary>
        /// Returning webpage loaded in the browser
        /// </summary>
        protected override IHTMLNativeControl GetActiveBrowser()
        {
            // Once an OE is embedded, its browser is returned; if the OE's Window is null, the
            // result is null rather than the base browser.
            if (oePlugin != null)
            {
                return oePlugin.Window?.Browser;
            }

            return base.GetActiveBrowser();
        }

        /// <summary>
        /// Handling plugin state change
        /// </summary>
        protected override void OnPluginStateChanged()
        {
            base.OnPluginStateChanged();

            // The child panels are opened when this plugin reaches Initialized; each create method
            // returns early when a restore ID is pending.
            if (PluginState == PluginState.Initialized)
            {
                CreateOe();
                CreateTS();
            }
        }

        /// <summary>
        /// Change the plugin settings in which GUID components are used when the identifier is changed
        /// </summary>
        public override void ReplaceGUID(Dictionary<string, string> guidMaps)
        {
            base.ReplaceGUID(guidMaps);

            // When IDs are remapped, pending child IDs follow the mapping; an ID absent from the
            // map is kept.
            if (!string.IsNullOrEmpty(RestoreOeId) && guidMaps.TryGetValue(RestoreOeId, out string newOeGuid))
            {
                RestoreOeId = newOeGuid;
            }

            if (!string.IsNullOrEmpty(TSPluginRestoreId) && guidMaps.TryGetValue(TSPluginRestoreId, out string newPluginGuid))
            {
                this.TSPluginRestoreId = newPluginGuid;
            }
        }

        /// <summary>
        /// List of panels to save template
        /// </summary>
        public override List<IPlugin> GetPanelsForSaveTemplate()
        {
            // Child panels are listed before the base panels so the template saves them with this
            // panel.
            var result = new List<IPlugin>();

            if (oePlugin != null)
            {
                result.Add(oePlugin);
            }

            if (tsPlugin != null)
            {
                result.Add(tsPlugin);
            }

            result.AddRange(base.GetPanelsForSaveTemplate());

            return result;
        }

        private void DataLatencyObserver_OnStateChanged()
        {
            // Reports the latency in whole milliseconds while a delay is detected, otherwise 0.
            UpdateDelayState(dataLatencyObserver.HasDataDelay ? (int)dataLatencyObserver.DataLatency.TotalMilliseconds : 0);
        }

        #endregion

        #region Embedded OE

        /// <summary>
        /// Unlike ShowToolbar, the setter has no equality check, so assigning the same value still
        /// refreshes the button and the OE window.
        /// </summary>
        protected bool ShowOe
        {
            get
            {
                return showOe;
            }

            set
            {
                showOe = value;
                SetOeVisibility(showOe);
            }
        }

        /// <summary>
        /// Read from the OE's shared properties. Without an OE, width defaults to 113 and alignment
        /// to 1, which OnLayoutUpdated places on the right.
        /// </summary>
        protected int OeWidth => (int?)oePlugin?.GetSharedPropertyValue(SHARED_WIDTH_PROP_NAME) ?? 113;
        protected int OeAlignment => (int?)oePlugin?.GetSharedPropertyValue(SHARED_ALIGNMENT_NAME) ?? 1;
        

        protected double OeQuantity
        {
            // Reads the live OE value, 0 without an OE; the setter also caches the value for
            // EmbedOe.
            get => (double?)oePlugin?.GetSharedPropertyValue(SHARED_QUANTITY_PROP_NAME) ?? 0;
            set
            {
                oeQuantity = value;
                oePlugin?.SetSharedPropertyValue(SHARED_QUANTITY_PROP_NAME, value);
            }
        }

        protected bool OeIsTradingLocked
        {
            // Same pattern: the live OE value, or false, with the setter caching for a later
            // embed.
            get => (bool?)oePlugin?.GetSharedPropertyValue(SHARED_IS_TRADING_LOCKED) ?? false;
            set
            {
                oeIsTradingLocked = value;
                oePlugin?.SetSharedPropertyValue(SHARED_IS_TRADING_LOCKED, value);
            }
        }

        /// <summary>
        /// Shared property names exchanged with the embedded OE through Get/SetSharedPropertyValue.
        /// </summary>
        private const string SHARED_QUANTITY_PROP_NAME = "Quantity";
        private const string SHARED_QTY_BUTTONS_PROP_NAME = "QtyButtons";
        private const string SHARED_WIDTH_PROP_NAME = "Width";
        private const string SHARED_IS_TRADING_LOCKED = "IsTradingLocked";
        private const string SHARED_ALIGNMENT_NAME = "Alignment";

        /// <summary>
        /// Assigned only in EmbedOe; the OE arrives asynchronously, so members check it for null.
        /// </summary>
        private IPlugin oePlugin;
        private IList<SettingItem> oeSettings;
        private bool showOe;
        private double oeQuantity;
        private bool oeIsTradingLocked;
        private string RestoreOeId { get; set; }

        /// <summary>
        /// Create an OE instance
        /// </summary>
        private void CreateOe()
        {
            // A pending restore ID means an existing OE will be found by OnAsyncTimer, so no new
            // one is opened.
            if (!string.IsNullOrEmpty(RestoreOeId))
            {
                return;
            }

            // The OE is opened at y = -3000, away from the visible area, with the current OeWidth,
            // before being reparented into this window.
            var oePluginInitInfo = new CreatePluginInitialInfo()
            {
                Bounds = new Rectangle(100, -3000, OeWidth, 200)
            };

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "EmbeddedOrderEntry",
                CreatePluginInitialInfo = oePluginInitInfo,
                CommandCallback = EmbedOe
            });
        }

        /// <summary>
        /// Use OE plugin
        /// </summary>
        private void EmbedOe(IPlugin oePlugin)
        {
            // A failed open is logged with this panel's title and leaves oePlugin unchanged.
            if (oePlugin == null)
            {
                Core.Instance.Loggers.Log("Fail to assign OE to " + this.Title, LoggingLevel.Error);
                return;
            }

            try
            {
                // The field is set before the UI-thread block, so other members treat the OE as
                // present as soon as this runs.
                this.oePlugin = oePlugin;

                Window.Invoke(() =>
                {
                    // Add as child plugin to set all dependencies correctly, like linking state.
                    Application.Instance.SendCommand(new ApplicationCommandSetParent()
                    {
                        Plugin = this.oePlugin,
                        Parent = this
                    });

                    if (oeSettings != null)
                    {
                        this.oePlugin.Settings = oeSettings;
                    }

                    // Pushes the selector's symbol, the cached quantity, the account, the lock
                    // state and the sending source to the OE.
                    oePlugin.SetSharedPropertyValue("CurrentSymbol", this.SymbolController.CurrentSymbol);

                    // A cached quantity of 0 is not sent, so the OE keeps its own quantity.
                    if (oeQuantity != 0d)
                    {
                        oePlugin.SetSharedPropertyValue(SHARED_QUANTITY_PROP_NAME, oeQuantity);
                    }

                    if (CurrentAccount != null)
                    {
                        oePlugin.SetSharedPropertyValue("CurrentAccount", CurrentAccount);
                    }

                    this.oePlugin.SetSharedPropertyValue(SHARED_IS_TRADING_LOCKED, oeIsTradingLocked);
                    this.oePlugin.SetSharedPropertyValue("SendingSource", OESendingSource);

                    // settings, which cannot be changed in OE
                    (this.oePlugin.Window.Layout.VerticalAlignment) = NativeVerticalAlignment.Stretch;
                    (this.oePlugin.Window.Layout.Visible) = ShowOe;
                    ((Plugin)this.oePlugin).HeaderVisible = false;

                    //Simply apply CSS class "noFocus" (without assigning variables into the template).
                    //The HTML anchor tags will not be destroyed.
                    this.oePlugin.Window.Browser.UpdateHtml("panel", HtmlAction.ClassName, "noFocus");
                    // Relayout happens before the event subscriptions, using the OE's own width
                    // and alignment.
                    OnLayoutUpdated();

                    // subscribe events
                    this.oePlugin.SubscribeEvent(nameof(OrderEntryPluginEvent.SelectedSymbolChanged), OnOESymbolChanged);
                    this.oePlugin.SubscribeEvent(nameof(OrderEntryPluginEvent.SelectedAccountChanged), OnAccountChanged);
                    this.oePlugin.SubscribeEvent(nameof(OrderEntryPluginEvent.OrderParametersChanged), OnOrderParametersChanged);
                    this.oePlugin.SubscribeEvent(nameof(UserInterfaceEvents.OnOEVisibilityChanged), OnOEVisibilityChanged);
                    this.oePlugin.SubscribeEvent(nameof(UserInterfaceEvents.OnCallOrderEntrySettings), OnShowOESettings);
                    // Re-evaluated last, once the OE is wired up.
                    UpdateTradingEnability();
                });
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Change symbol in OE
        /// </summary>
        protected void OnOESymbolChanged(IPlugin plugin, object[] args)
        {
            // Ignores events without a Symbol argument or before the scalper control exists, and
            // assigns only a different symbol.
            if (args.Length == 0 || !(args[0] is Symbol symbol) || ScalperControlBase == null)
            {
                return;
            }

            if (CurrentSymbol != symbol)
            {
                CurrentSymbol = symbol;
            }
        }

        /// <summary>
        /// Invoke predefined quantity button
        /// </summary>
        /// <param name="buttonIndex"></param>
        protected void InvokePredefinedQtyButton(int buttonIndex)
        {
            try
            {
                // A numeric button index goes through the same "ExecuteAction" property that
                // trading commands use with string IDs.
                oePlugin?.SetSharedPropertyValue("ExecuteAction", buttonIndex);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        protected void InvokeOeTradingOperation(string oeTradingOperationId)
        {
            try
            {
                oePlugin?.SetSharedPropertyValue("ExecuteAction", oeTradingOperationId);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        private void OnShowOESettings(IPlugin plugin, object[] args)
        {
            ShowPanelSettings("Order Entry");
        }

        private void OnOEVisibilityChanged(IPlugin plugin, object[] args)
        {
            if (args.Length == 0 || ScalperControlBase == null)
            {
                return;
            }

            // The OE can show or hide itself; routing through ShowOe keeps the toolbar button in
            // step.
            ShowOe = (bool)args[0];
        }

        #endregion

        #region TimeSales

        private string TSPluginRestoreId { get; set; }

        protected bool ShowTS
        {
            get { return timeSalesVisible; }
            set
            {
                timeSalesVisible = value;
                SetTsVisibility(timeSalesVisible);
            }
        }

        protected IPlugin tsPlugin;
        private IList<SettingItem> tsSettings;
        private bool timeSalesVisible;

        /// <summary>
        /// Create an TS instance
        /// </summary>
        private void CreateTS()
        {
            // As with the OE, a pending restore ID defers to the lookup in OnAsyncTimer.
            if (!string.IsNullOrEmpty(TSPluginRestoreId))
            {
                return;
            }

            var pluginInitInfo = new CreatePluginInitialInfo()
            {
                Bounds = new Rectangle(100, -3000, 200, 200)
            };

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "ScalperTimeAndSalesEmbeddedPanel",
                CreatePluginInitialInfo = pluginInitInfo,
                CommandCallback = EmbedTS
            });
        }

        /// <summary>
        /// Use plugin
        /// </summary>
        private void EmbedTS(IPlugin tsPlugin)
        {
            if (tsPlugin == null)
            {
                Core.Instance.Loggers.Log("Fail to assign T&S to " + this.Title, LoggingLevel.Error);
                return;
            }
            try
            {
                this.tsPlugin = tsPlugin;

                Window.Invoke(() =>
                {
                    // Add as child plugin to set all dependencies correctly, like linking state.
                    Application.Instance.SendCommand(new ApplicationCommandSetParent()
                    {
                        Plugin = this.tsPlugin,
                        Parent = this
                    });

                    if (tsSettings != null)
                    {
                        // Settings stored while the panel was absent are applied first; then its
                        // header and border are hidden, the host's symbol is passed, and it is
                        // placed in column 2, row 1.
                        this.tsPlugin.Settings = tsSettings;
                    }

                    (this.tsPlugin.Window.Layout.Visible) = ShowTS;
                    ((Plugin)this.tsPlugin).HeaderVisible = false;
                    ((Plugin)this.tsPlugin).BorderVisible = false;
                    ((Plugin)this.tsPlugin).CurrentSymbol = CurrentSymbol;
                    (this.tsPlugin.Window.Layout.HorizontalAlignment) = NativeHorizontalAlignment.Stretch;
                    (this.tsPlugin.Window.Layout.Column) = 2;
                    (this.tsPlugin.Window.Layout.Row) = 1;

                    // Raises the T&S visibility event before the relayout.
                    ResetTimeAndSales();
                    OnLayoutUpdated();
                });
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        private void ResetTimeAndSales()
        {
            tsPlugin.RizeEvent(UserInterfaceEvents.ExternalVisibleChanged.ToString());
        }

        #endregion

        public PlaceOrderRequestParameters CurrentPlaceOrderParameters(OrderType orderType)
        {
            // Asks the OE by method name; without an OE, or with a result of another type, returns
            // null.
            return oePlugin?.InvokeMethod("GetCurrentPlaceOrderParameters", orderType) as PlaceOrderRequestParameters;
        }

        public string SendingSource => Title;

        public bool TryPlaceOrder(OrderRequestParameters requestParameters, Action onSuccessCallback = null)
        {
            // Returns false when no OE is embedded or the call returns no value.
            return (bool?)oePlugin?.InvokeMethod("TryPlaceOrder", requestParameters, onSuccessCallback) ?? false;
        }

        public void ChartVisualTrading(IOrder parentOrder, ChartTradingOperation tradingOperation, ChartTradingOperationValues tradingOperationValues = null)
        {
        }

        protected virtual void SymbolController_ValueChanged()
        {
            // Writes the field directly, then updates the latency observer, the scalper control,
            // the linking service, the OE, the account, the level1 bar and the T&S with the
            // selected symbol.
            currentSymbol = SymbolController.CurrentSymbol;
            if (dataLatencyObserver != null)
            {
                dataLatencyObserver.CurrentSymbol = currentSymbol;
            }
            ScalperControlBase.Symbol = currentSymbol;
            this.PublishLinking(LinkingScope.Symbol, currentSymbol);

            //Scalper2 should set the symbol for the Order Entry component
            if (oePlugin is ICurrentSymbol oe1)
            {
                oe1.CurrentSymbol = SymbolController.CurrentSymbol;
            }

            // Account priority: the OE's account, then this panel's account, then the default
            // account for the symbol.
            if (oePlugin is ICurrentAccount oeAccount)
            {
                ScalperControlBase.Account = oeAccount.CurrentAccount;
            }
            else if (CurrentAccount != null)
            {
                ScalperControlBase.Account = CurrentAccount;
            }
            else if (CurrentSymbol != null)
            {
                CurrentAccount = Application.Instance.Settings.GetDefaultAccount(CurrentSymbol);
                ScalperControlBase.Account = CurrentAccount;
            }

            if (level1BarManager != null && SymbolController != null)
            {
                level1BarManager.Symbol = SymbolController.CurrentSymbol;
            }

            // The T&S is cast directly, so it must implement ICurrentSymbol.
            if (tsPlugin != null)
            {
                ((ICurrentSymbol)tsPlugin).CurrentSymbol = SymbolController.CurrentSymbol;
            }

            UpdateTradingEnability();
            UpdateTitle();
        }

        protected virtual void SymbolController_OnDoDragDrop(object[] obj)
        {
            DoDragDrop(obj);
        }

        private void OnAccountChanged(IPlugin plugin, object[] args)
        {
            if (args.Length == 0 || ScalperControlBase == null)
            {
                return;
            }

            Account selectedAccount = args[0] as Account;
            ScalperControlBase.Account = selectedAccount;
            // The comparison keeps an account the OE already reports from being written back to it
            // and republished.
            if (CurrentAccount != selectedAccount)
            {
                CurrentAccount = selectedAccount;
            }
        }

        private void OnOrderParametersChanged(IPlugin plugin, object[] args)
        {
            // Only a first argument that is a settings list is republished as linked order
            // parameters.
            if (!args.Any() || !(args.First() is IList<SettingItem> orderParams))
            {
                return;
            }

            // Publish as linking order parameters.
            this.PublishLinking(LinkingScope.OrderParameters, new OrderEntryLinkingArgument()
            {
                OrderParameters = orderParams
            });
        }

        private void ShowOeBtnController_Click(ToolBarRendererBaseItem item)
        {
            ShowOe = !ShowOe;
        }

        private void ShowTsBtnController_Click(ToolBarRendererBaseItem item)
        {
            ShowTS = !ShowTS;
        }

        private void Instance_TradingLockedStatusChanged(TradingStatus status)
        {
            UpdateTradingEnability();
        }

        private void LockMouseTradingButtonViewController_Click(ToolBarRendererBaseItem obj)
        {
            // Only flips the flag on the scalper control; the button and OE lock follow in
            // MouseTradingLockedChanged.
            ScalperControlBase.IsMouseTradingLocked = !ScalperControlBase.IsMouseTradingLocked;
        }

        private void EnabledKeyBoardTradingButtonItem_Click(ToolBarRendererBaseItem obj)
        {
            ToggleKeyboardTrading();
        }

        protected void KeyBoardTradingActiveChanged()
        {
            // Syncs the button with the scalper control, logs the switch with the current symbol,
            // and redraws the toolbar and the caption's keyboard trading mark.
            enabledKeyBoardTradingButtonItem.Checked = ScalperControlBase.IsKeyBoardTradingActive;

            Core.Instance.Loggers.Log(
                (TitleWithDetails ?? PluginShortName) + " warning",
                    $"{(ScalperControlBase.IsKeyBoardTradingActive ? "Keyboard trading activated" : "Keyboard trading deactivated")} for {CurrentSymbol}");

            ToolBarRenderer.BGisDirty();
            CaptionRenderer.IsKeyboardTrading = ScalperControlBase.IsKeyBoardTradingActive;
            CaptionRenderer.BGisDirty();
        }

        protected void MouseTradingLockedChanged()
        {
            LockMouseTradingButtonViewController.Checked = ScalperControlBase.IsMouseTradingLocked;
            // The mouse lock is mirrored to the OE through its shared lock property.
            OeIsTradingLocked = ScalperControlBase.IsMouseTradingLocked;
            ToolBarRenderer.BGisDirty();
        }

        protected void SetOeVisibility(bool visibility)
        {
            // Updates the button, then the OE window and layout, then redraws the toolbar;
            // ShowOeBtnController must exist.
            ShowOeBtnController.Checked = visibility;
            UpdateOeVisibility();
            ToolBarRenderer?.BGisDirty();
        }

        private void UpdateOeVisibility()
        {
            if (this.oePlugin != null)
            {
                // OE visibility and relayout are applied on the window's thread; with no OE,
                // nothing happens.
                Window.Invoke(() =>
                {
                    this.oePlugin.Window.Layout.Visible = ShowOe;
                    OnLayoutUpdated();
                });
            }
        }

        protected void SetTsVisibility(bool visibility)
        {
            ShowTsBtnController.Checked = visibility;

            if (tsPlugin != null)
            {
                Window.Invoke(() =>
                {
                    tsPlugin.Window.Layout.Visible = ShowTS;
                    OnLayoutUpdated();
                });
            }

            ToolBarRenderer?.BGisDirty();
        }

        private void UpdateTradingEnability()
        {
            var tradingAllowed = ScalperControlBase.IsTradingAllowed;

            if (LockMouseTradingButtonViewController != null)
            {
                // The mouse button is enabled only when trading is allowed and the core trading
                // status is Normal; the keyboard button copies that state.
                LockMouseTradingButtonViewController.Enabled =
                    tradingAllowed && Core.Instance.TradingStatus == TradingStatus.Normal;
            }

            enabledKeyBoardTradingButtonItem.Enabled = LockMouseTradingButtonViewController.Enabled;

            ScalperControlBase.UpdateTradingEnability();

            UpdateOeVisibility();
            ToolBarRenderer?.BGisDirty();
        }

        private void ReinitializeGridStructure(double vKoef = 2)
        {
            // NaN or 0 falls back to 2. The first column weight is 100 times the ratio, truncated:
            // 2 gives 200, 1.5 gives 150. The third column is set to 200 with the Pixel size type.
            if (vKoef.IsNanOrDefault())
            {
                vKoef = VKOEF_SPLITTER_DEFAULT;
            }

            var multiplyVKoef = 100;
            Window.ReinitializeGridStructure(new NativeGridDefinition()
            {
                Rows = new List<NativeGridItemDefinitionDefinition>() {
                    new NativeGridItemDefinitionDefinition(false, 100),
                },
                Columns = new List<NativeGridItemDefinitionDefinition>() {
                    new NativeGridItemDefinitionDefinition(false, (int)(multiplyVKoef * vKoef)),
                    new NativeGridItemDefinitionDefinition(true,  100),
                    new NativeGridItemDefinitionDefinition(false, 200){ SizeType = NativeGridItemDefinitionSizeType.Pixel }
                }
            });
        }

        #region Implement ISymbolsMappingDependency

        /// <summary>
        /// Update plugin's symbols into requested symbols.
        /// </summary>
        /// <param name="symbols">Requested symbols. If null, then symbol will be updated to default.</param>
        public void UpdateSymbols(params Symbol[] symbols)
        {
            // Responds to a mapping change by re-running Populate, which refreshes enablement, the
            // symbol selector and the scalper control.
            Populate();
        }

        #endregion

        #region Implement ILinkable

        /// <summary>
        /// Linking state and its change event come from the service registered in Initialize, so
        /// they are available only after Initialize.
        /// </summary>
        public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;

        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add
            {
                this.GetService<LinkingPluginService>().LinkingStateChanged += value;
            }
            remove
            {
                this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
            }
        }

        public bool TryGetLinkingArgument(LinkingScope scope, out object argument)
        {
            argument = null;
            // For order parameters, the OE's argument is returned and the method reports success
            // even when that argument is null.
            if (scope is OrderParametersLinkingScope)
            {
                argument = GetOrderEntryLinkingArgument();
                return true;
            }

            return false;
        }

        public bool HandleLinkingArgument(LinkingScope scope, object argument)
        {
            if (scope is OrderParametersLinkingScope)
            {
                // Order parameters are accepted outright without an OE handler; otherwise the OE
                // decides. Other scopes return false.
                return !(this.oePlugin is ILinkingArgumentHandler handler) || handler.HandleLinkingArgument(scope, argument);
            }

            return false;
        }

        private OrderEntryLinkingArgument GetOrderEntryLinkingArgument()
        {
            // Yields the OE's argument only when the OE provides one of type
            // OrderEntryLinkingArgument; otherwise null.
            if (this.oePlugin is ILinkingArgumentProvider provider &&
                provider.TryGetLinkingArgument(LinkingScope.OrderParameters, out var argument) &&
                argument is OrderEntryLinkingArgument orderEntryLinkingArgument)
            {
                return orderEntryLinkingArgument;
            }

            return null;
        }

        #endregion
    }
}
