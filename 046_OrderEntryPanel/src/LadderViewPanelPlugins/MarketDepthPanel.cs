/*
 * Defines a market-depth trading panel that the host creates from the description returned by
 * GetInfo. Initialize first runs the base setup, then creates the MarketDepthControl that draws
 * the ladder. It also routes the control's context-menu requests to GetContextMenu and keeps the
 * toolbar's mouse-lock and keyboard-trading buttons in step with the control through its change
 * events. Settings reach the control in two ways: UpdateSettings pushes the global
 * volume-abbreviation flag and redraws, and ProcessSettingsVisualGroups sorts the base's setting
 * tree into named visual groups. Dispose detaches the menu-ready and lock-state handlers before
 * the base tears the panel down.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using LadderViewPanelPlugins.HotKeys;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Controls;
// using WorkspacesPresenters.V2.Editors.CommonEditors.CustomTypePropertyEditor; -- mdcontrol: a namespace of the host (037), nothing of it used here

namespace LadderViewPanelPlugins
{
    public class MarketDepthPanel : ScalperLikePanelBase, IMarketDepthHotKey, IScalperHotKeyBaseHandler
    {
        /// <summary>
        /// Plugin info.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            // Starts from the host's panel defaults and then changes only the drop and
            // browser-usage flags.
            NativeWindowParameters windowParameters = NativeWindowParameters.Panel;
            windowParameters.AllowDrop = true;
            windowParameters.BrowserUsageType = BrowserUsageType.None; // was Embedded; the panel draws its own caption (ScalperLikePanelBase lays out CaptionRenderer, which Plugin makes only for None)
            // The returned description carries the panel's identity, template, icon, size hints
            // and custom flags. AllowSaveSymbolAndAccountToTemplate lets a saved template keep the
            // chosen symbol and account.
            return new()
            {
                Name = nameof(MarketDepthPanel),
                Title = loc.key("Market depth"),
                ShortName = "MD",
                Group = PluginGroup.General,
                FolderName = "LadderViewPanel",
                TemplateName = "layoutMarketDepth.html",
                IconName = "MarketDepthPanelIcon.ico",
                SortIndex = 40,
                WindowParameters = windowParameters,
                HelpURL = "https://help.mitano.com/trading-panels/market-depth",
                CustomProperties = new Dictionary<string, object>
                {
                    { "SYMBOL_PROVIDER", true },
                    { "ALLOW_MANUAL_CREATION", true }
                },
                AllowSaveSymbolAndAccountToTemplate = true
            };
        }

        /// <summary>
        /// Default window size
        /// </summary>
        public override Size DefaultSize
        {
            get
            {
                // Starts at two unit rows and grows to three when two would be under 420 pixels.
                // For example, with a unit height of 200, two rows give 400, which is below 420,
                // so the height becomes 600. With a unit height of 250, two rows give 500 and the
                // height stays 500.
                int rowsCount = 2;
                if (this.UnitSize.Height * rowsCount < 420)
                    rowsCount = 3;

                // Width is always two unit columns, whatever the row count.
                return new Size(this.UnitSize.Width * 2, this.UnitSize.Height * rowsCount);
            }
        }

        /// <summary>
        /// A fixed label returned through the base's sending-source hook; changing it changes what
        /// the base reports for orders sent from this panel.
        /// </summary>
        protected override string OESendingSource =>
            "MD Embedded OE";

        /// <summary>
        /// Initialization
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            // Created only after base.Initialize has finished. The panel passes itself as an
            // argument, so the control can call back into it.
            ScalperControlBase = new MarketDepthControl(this.Window, this, this.FormattedValueProvider);
            ScalperControlBase.Initialize();
            // Opening a menu is a two-step exchange: the control asks GetContextMenu for the
            // items, then raises ContextMenuReady so the panel can show them.
            ScalperControlBase.ContextMenuRequested += this.GetContextMenu;
            ScalperControlBase.ContextMenuReady += this.ShowContextMenu;

            // Copies the control's current lock and keyboard states onto the toolbar buttons
            // before subscribing. The change handlers below only fire on later changes, so without
            // this copy the buttons would start out of step.
            this.LockMouseTradingButtonViewController.Checked = ScalperControlBase.IsMouseTradingLocked;
            this.enabledKeyBoardTradingButtonItem.Checked = ScalperControlBase.IsKeyBoardTradingActive;

            ScalperControlBase.IsMouseTradingLockedChanged += this.MouseTradingLockedChanged;
            ScalperControlBase.IsKeyBoardTradingActiveChanged += this.KeyBoardTradingActiveChanged;

            // Applies the current theme once at start so the first frame uses the right colors.
            this.ScalperControlBase.OnThemeChanged();

            // Replaces the plain title with one that shows the symbol. UpdateTitle refreshes it
            // when the symbol or the language changes.
            this.CustomPluginTitle = new SymbolInPluginTitle(this);
        }

        public override void Dispose()
        {
            // The control is null when Initialize never ran, so the unsubscribe is guarded.
            if (ScalperControlBase != null)
            {
                ScalperControlBase.ContextMenuReady -= this.ShowContextMenu;
                ScalperControlBase.IsMouseTradingLockedChanged -= this.MouseTradingLockedChanged;
                ScalperControlBase.IsKeyBoardTradingActiveChanged -= this.KeyBoardTradingActiveChanged;
            }

            // The base is disposed last, after the panel's handlers are detached from the control.
            base.Dispose();
        }

        public override void UpdateSettings()
        {
            base.UpdateSettings();

            // Unboxes the global setting directly. This throws if the value is missing, which
            // gives a null, or if it is not a bool.
            var abbreviateSize = (bool)Application.Instance.Settings.GetSettingValue("AbbreviateVolumes");
            ScalperControlBase.AbbreviateVolumes = abbreviateSize;
            // Forces a redraw so the volumes change their format at once, not on the next data
            // update.
            ScalperControlBase.RedrawBuffer();
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            // The symbol selector follows the toolbar visibility. The null check covers a layout
            // pass that runs before the controller exists.
            if (this.SymbolController != null)
                this.SymbolController.Visible = ShowToolbar;
        }

        /// <summary>
        /// Get settings visual groups.
        /// </summary>
        public override void ProcessSettingsVisualGroups(IList<SettingItem> settings)
        {
            // The base builds the items first; this method then only assigns them to visual
            // groups. The integer passed to each group is its index, from 10 for View up to 40 for
            // Level1 bar.
            base.ProcessSettingsVisualGroups(settings);

            SettingItemVisualGroup gViewSettings = new SettingItemVisualGroup(loc._("View"), 10);
            SettingItemVisualGroup gOrderEntrySettings = new SettingItemVisualGroup(loc._("Order Entry"), 13);
            SettingItemVisualGroup gTimeSalesSettings = new SettingItemVisualGroup(loc._("Time & Sales"), 14);
            SettingItemVisualGroup gColoringSettings = new SettingItemVisualGroup(loc._("Coloring"), 20);
            SettingItemVisualGroup gPositionBarSettings = new SettingItemVisualGroup(loc._("Position bar"), 30);
            SettingItemVisualGroup gLevel1BarSetitngs = new SettingItemVisualGroup(loc._("Level1 bar"), 40);
            // Each extra path argument steps one level into the tree. ModelSettings as a whole
            // goes to Coloring here, while three of its children are placed under View below.
            settings.ApplyVisualGroup(gColoringSettings, "ModelSettings"); // the setting names (nameof of another control generation)
            settings.ApplyVisualGroup(gColoringSettings, "GridColor"); // the setting names (nameof of another control generation)
            settings.ApplyVisualGroup(gColoringSettings, "BackColor"); // the setting names (nameof of another control generation)
            settings.ApplyVisualGroup(gPositionBarSettings, "PositionInfoRenderer"); // the setting names (nameof of another control generation)
            settings.ApplyVisualGroup(gViewSettings, "ModelSettings", "UseCustomTickSize"); // the setting names (nameof of another control generation)
            settings.ApplyVisualGroup(gViewSettings, "ModelSettings", "CustomTickSize"); // the setting names (nameof of another control generation)
            settings.ApplyVisualGroup(gViewSettings, "ModelSettings", "AggregateSizeByPrice"); // the setting names (nameof of another control generation)
            settings.ApplyVisualGroup(gViewSettings, "GridType"); // the setting names (nameof of another control generation)
            // The second segment is a single item name that contains a dot, not two levels. The
            // same holds for the name concatenated below.
            settings.ApplyVisualGroup(gViewSettings, "GeneralSettingsGroup", "ScalperGeneralSettings.MainTextFont");
            settings.ApplyVisualGroup(gViewSettings, "GeneralSettingsGroup", "RedrawDelayMs");
            settings.ApplyVisualGroup(gViewSettings, "ScalperHighLowRenderer" + "." + "Visible"); // the setting names (nameof of another control generation)
            settings.ApplyVisualGroup(gOrderEntrySettings, "ShowOE");
            settings.ApplyVisualGroup(gOrderEntrySettings, "OEQtyButtons");
            // The oeSettings group, then its actions subgroup, and then the show flag inside each
            // named action are all placed under Order Entry.
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "sell_ask", "sell_ask.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "sell_bid", "sell_bid.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "sell_mkt", "sell_mkt.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "buy_ask", "buy_ask.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "buy_bid", "buy_bid.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "buy_mkt", "buy_mkt.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "flatten", "flatten.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "break_even", "break_even.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "closepositions", "closepositions.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "reverse", "reverse.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "cancelorders", "cancelorders.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "cancelbuy", "cancelbuy.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "cancelsell", "cancelsell.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "cancellimit", "cancellimit.show");
            settings.ApplyVisualGroup(gOrderEntrySettings, "oeSettings", "actions", "cancelstop", "cancelstop.show");
            settings.ApplyVisualGroup(gTimeSalesSettings, "ShowTS"); // the setting names (nameof of another control generation)

            // The pattern match skips the block when tsSettings is absent or is not a group. Table
            // is excluded because its children are placed by the next loop.
            if (settings.GetItemByPath("tsSettings") is SettingItemGroup tsGroup)
            {
                foreach (SettingItem item in ((IList<SettingItem>)tsGroup.Value).Where(i => i.Name != "Table"))
                    settings.ApplyVisualGroup(gTimeSalesSettings, "tsSettings", item.Name);
            }

            // Columns is excluded here and handled by the next loop, which gives each column its
            // own subgroup.
            if (settings.GetItemByPath("tsSettings", "Table") is SettingItemGroup tableGroup)
            {
                foreach (SettingItem item in ((IList<SettingItem>)tableGroup.Value).Where(i => i.Name != "Columns"))
                    settings.ApplyVisualGroup(gTimeSalesSettings, "tsSettings", "Table", item.Name);
            }

            if (settings.GetItemByPath("tsSettings", "Table", "Columns") is SettingItemGroup columnsGroup)
            {
                // Columns whose visibility is HideAlways are skipped. Each remaining column gets a
                // visual group named by its localized name, with index 0, and nested under Time &
                // Sales through the third constructor argument. All of that column's items go into
                // it.
                foreach (SettingItem item in ((IList<SettingItem>)columnsGroup.Value).Where(i => i.VisibilityMode != VisibilityMode.HideAlways))
                {
                    var visualGroup = new SettingItemVisualGroup(loc._(item.Name), 0, gTimeSalesSettings);
                    foreach (SettingItem columnItem in (IList<SettingItem>)item.Value)
                        settings.ApplyVisualGroup(visualGroup, "tsSettings", "Table", "Columns", item.Name, columnItem.Name);
                }
            }

            settings.ApplyVisualGroup(gLevel1BarSetitngs, "Level1BarSettings");

            // Two general settings are hidden from this panel's settings screen. The lookup can
            // return null, in which case nothing is changed.
            var allowNewSLTP = settings.GetItemByPath("GeneralSettingsGroup", "AllowNewSLTP");
            if (allowNewSLTP != null)
                allowNewSLTP.VisibilityMode = VisibilityMode.HideAlways;

            var useStopInsteadLimit = settings.GetItemByPath("GeneralSettingsGroup", "UseStopInsteadLimit");
            if (useStopInsteadLimit != null)
                useStopInsteadLimit.VisibilityMode = VisibilityMode.HideAlways;
        }

        /// <summary>
        /// Update panel title if symbol changed.
        /// </summary>
        protected override void SymbolController_ValueChanged()
        {
            // The base applies the new symbol first, so UpdateTitle reads the new one.
            base.SymbolController_ValueChanged();
            this.UpdateTitle();
        }

        /// <summary>
        /// On localization required
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            // The control's own texts are localized before the title is rebuilt in the new
            // language.
            ScalperControlBase.Localize();
            this.UpdateTitle();
        }

        /// <summary>
        /// A new list is built on each request, so checked states and enabled flags reflect the
        /// values at the moment the menu opens.
        /// </summary>
        private IEnumerable<NativeMenuItem> GetContextMenu(ScalperMouseNativeEventArgs e)
        {
            var items = new List<NativeMenuItem>();

            items.Add(new NativeMenuItem
            {
                Text = loc._("Symbols lookup"),
                Action = arg => { this.SymbolController.ShowLookup(); }
            });
            items.Add(new NativeMenuSeparator());

            var control = this.ScalperControlBase;
            // The aggregation toggle appears only when the control is a MarketDepthControl. The
            // action flips the captured control's flag each time it is clicked.
            if (control is MarketDepthControl md)
            {
                items.Add(new NativeMenuItem
                {
                    Text = loc._("Aggregate size by price"),
                    IsCheckable = true,
                    Checked = md.AggregateSizeByPrice,
                    Action = arg =>
                    {
                        md.AggregateSizeByPrice = !md.AggregateSizeByPrice;
                    }
                });
            }
            items.Add(new NativeMenuSeparator());

            // Rollover is offered only for symbols that allow it. The submenu's items are built
            // when the submenu opens, so the contract list is fetched at that moment; when no
            // contracts come back, the function returns null.
            if (this.CurrentSymbol.IsAllowedForRollover())
            {
                items.Add(new NativeMenuItem
                {
                    Text = loc._("Rollover"),
                    ItemsInitizalizationFunc = () =>
                    {
                        var symbolsForRollover = Core.Instance.GetSymbolsForRollover(CurrentSymbol);
                        // Each contract is labelled with its name and short expiration date. The
                        // current contract is listed but disabled, so a rollover always maps the
                        // current symbol to a different contract, with no cancellation.
                        return symbolsForRollover == null ? null : symbolsForRollover.Select(contract => new NativeMenuItem
                        {
                            Text = $"{contract.Name} ({contract.ExpirationDate:d})",
                            Enabled = !contract.Equals(CurrentSymbol),
                            Action = _ => this.Rollover(new RolloverParameters { SymbolsMap = new Dictionary<Symbol, Symbol> { [this.CurrentSymbol] = contract } }, System.Threading.CancellationToken.None),
                        }).ToList();
                    }
                });
                items.Add(new NativeMenuSeparator());
            }

            items.Add(new NativeMenuSeparator());
            items.Add(new NativeMenuItem
            {
                Text = loc._("View"),
                Items = new List<NativeMenuItem>
                {
                    new()
                    {
                        // Order entry shows as checked only when its toolbar button is checked and
                        // trading is allowed. It is disabled when trading is not allowed, so it
                        // cannot be turned on then.
                        Text = loc._("Order entry"),
                        IsCheckable = true,
                        Checked = this.ShowOeBtnController.Checked && this.ScalperControlBase.IsTradingAllowed,
                        Enabled = this.ScalperControlBase.IsTradingAllowed,
                        ClickType = NativeMenuClickType.ClickWithClose,
                        Action = arg =>
                        {
                            // Each view toggle flips a panel property, and ClickWithClose closes
                            // the menu after the click.
                            this.ShowOe = !this.ShowOe;
                        }
                    },
                    new()
                    {
                        Text = loc._("Time & Sales"),
                        IsCheckable = true,
                        Checked = this.ShowTsBtnController.Checked,
                        ClickType = NativeMenuClickType.ClickWithClose,
                        Action = arg =>
                        {
                            this.ShowTS = !this.ShowTS;
                        }
                    },
                    new()
                    {
                        Text = loc._("Toolbar"),
                        IsCheckable = true,
                        Checked = this.ShowToolbar,
                        ClickType = NativeMenuClickType.ClickWithClose,
                        Action = arg =>
                        {
                            this.ShowToolbar = !this.ShowToolbar;
                        }
                    },
                    new()
                    {
                        Text = loc._("Level1 panel"),
                        IsCheckable = true,
                        Checked = this.Level1PanelVisible,
                        ClickType = NativeMenuClickType.ClickWithClose,
                        Action = arg =>
                        {
                            this.Level1PanelVisible = !this.Level1PanelVisible;
                        }
                    },

                }
            });
            // Opens the panel's settings with the View group selected.
            items.Add(new NativeMenuItem
            {
                Text = loc._("Settings"),
                Action = arg =>
                {
                    this.ShowPanelSettings("View");
                }
            });

            return items;
        }

        /// <summary>
        /// A static list built once and shared by every instance. It lists the sell and buy entry
        /// keys, the cancel variants for all, near and far orders, the position actions, and two
        /// toggles for keyboard trading and the trading toolbar.
        /// </summary>
        public static List<Hotkey> Hotkeys { get; } =
        [
            ScalperHotKeyBase.SellMarket(),
            ScalperHotKeyBase.SellBid(),
            ScalperHotKeyBase.SellAsk(),

            ScalperHotKeyBase.BuyMarket(),
            ScalperHotKeyBase.BuyBid(),
            ScalperHotKeyBase.BuyAsk(),

            ScalperHotKeyBase.CancelAllOrders(),

            ScalperHotKeyBase.CancelBuyOrders(),
            ScalperHotKeyBase.CancelNearBuyOrder(),
            ScalperHotKeyBase.CancelNearBuyLimitOrder(),
            ScalperHotKeyBase.CancelNearBuyStopOrder(),
            ScalperHotKeyBase.CancelFarBuyOrder(),
            ScalperHotKeyBase.CancelFarBuyLimitOrder(),
            ScalperHotKeyBase.CancelFarBuyStopOrder(),

            ScalperHotKeyBase.CancelSellOrders(),
            ScalperHotKeyBase.CancelNearSellOrder(),
            ScalperHotKeyBase.CancelNearSellLimitOrder(),
            ScalperHotKeyBase.CancelNearSellStopOrder(),
            ScalperHotKeyBase.CancelFarSellOrder(),
            ScalperHotKeyBase.CancelFarSellLimitOrder(),
            ScalperHotKeyBase.CancelFarSellStopOrder(),

            ScalperHotKeyBase.CancelLimitOrders(),
            ScalperHotKeyBase.CancelStopOrders(),

            ScalperHotKeyBase.CloseAllPositions(),
            ScalperHotKeyBase.Flatten(),
            ScalperHotKeyBase.ReversePosition(),

            ScalperHotKeyBase.BreakEven(),
            ScalperHotKeyBase.AdjustSlTp(),
            ScalperHotKeyBase.ReverseAndCancel(),
            ScalperHotKeyBase.MatchQuantityToPositionSize(),

            ScalperHotKeyBase.ToggleKeyboardTrading(),
            ScalperHotKeyBase.ToggleTradingToolbar()
        ];
    }
}
