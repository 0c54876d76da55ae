/*
 * Hosts a DOM trader panel built around one DOMControl. Initialize creates that ladder, passes it
 * to the base as ScalperControlBase and links its change events to toolbar buttons and combo
 * boxes, so the toolbar and the ladder stay in step whichever side changes. The context menu, the
 * hotkey handlers and the settings grouping all read and flip properties on that same ladder.
 * Settings are kept per symbol in a static cache: the cache is written when the symbol changes or
 * the panel is disposed, and read back after the base has switched the symbol. Initialize must run
 * before any handler, because most members use the ladder field without a null check.
 */
#nullable disable

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using LadderViewPanelPlugins.HotKeys;
using OpenTelemetry;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Level1Bar;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer;
using TradingPlatform.PresentationLayer.Renderers.Level1Bar;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Controls;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace LadderViewPanelPlugins
{
    /// <summary>
    /// The ILadderHotKeyHandler members are implemented explicitly, so they can only be reached
    /// through that interface. The reset, refresh, autocenter and fit-width methods are public.
    /// Every hotkey path ends in a call on the ladder or on panel visibility properties.
    /// </summary>
    public sealed class LadderViewPanel : ScalperLikePanelBase, ISupportAutocentering, ILadderHotKeyHandler, IScalperHotKeyBaseHandler, ISupportDomReset, ISupportGlobalRefreshAndReloadHistory
    {
        /// <summary>
        /// Static, so every panel instance in the process shares one cache. It is keyed by symbol
        /// and holds the SettingsForSymbol last stored for that symbol by any DOM panel. A panel
        /// that selects a symbol therefore takes on whatever was stored for it earlier, by itself
        /// or by another panel. It is a plain Dictionary and no locking is done around it here.
        /// </summary>
        public static Dictionary<Symbol, IList<SettingItem>> SettingsForSymbolCache { get; set; } = new Dictionary<Symbol, IList<SettingItem>>();

        /// <summary>
        /// Static, so there is one close-confirmation flag for all DOM panels. It starts false.
        /// UseCloseConfirmation, GeneralSettings and the instance Settings setter all read and
        /// write this single field.
        /// </summary>
        private static bool ShowConfirmationOnClosePanel { get; set; } = false;

        /// <summary>
        /// Hotkey catalog, built once and shared by every panel. The ladder-specific entries come
        /// first. Next come nine quantity-button hotkeys that map the digit keys D1 to D9 onto
        /// button indices 0 to 8, so D1 presses the first button. The shared scalper order, cancel,
        /// position and toggle hotkeys follow, and the list closes with the reduce-only,
        /// keyboard-trading, trading-toolbar and fit-columns toggles.
        /// </summary>
        public static List<Hotkey> Hotkeys { get; } = new List<Hotkey>
        {
            LadderHotKey.CenterDOM(),
            LadderHotKey.ShowHideOE(),
            LadderHotKey.SetOrderSize(),
            LadderHotKey.ResetRecentBidAskCumulativeTradeSize(),
            LadderHotKey.ResetLiquidityChanges(),
            LadderHotKey.ResetLiquidityNumberOfChanges(),
            LadderHotKey.ToggleTableOnlyView(),
            LadderHotKey.ResetVolumeAnalysis(),
            LadderHotKey.RestoreVolumeAnalysis(),
            LadderHotKey.OEQtyButtonByIndex(NativeKey.D1, 0),
            LadderHotKey.OEQtyButtonByIndex(NativeKey.D2, 1),
            LadderHotKey.OEQtyButtonByIndex(NativeKey.D3, 2),
            LadderHotKey.OEQtyButtonByIndex(NativeKey.D4, 3),
            LadderHotKey.OEQtyButtonByIndex(NativeKey.D5, 4),
            LadderHotKey.OEQtyButtonByIndex(NativeKey.D6, 5),
            LadderHotKey.OEQtyButtonByIndex(NativeKey.D7, 6),
            LadderHotKey.OEQtyButtonByIndex(NativeKey.D8, 7),
            LadderHotKey.OEQtyButtonByIndex(NativeKey.D9, 8),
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
            LadderHotKey.ToggleReduceOnly(),
            ScalperHotKeyBase.ToggleKeyboardTrading(),
            ScalperHotKeyBase.ToggleTradingToolbar(),
            LadderHotKey.FitAllColumnsWidth()
        };

        /// <summary>
        /// Describes the plugin to the host: its internal name, localized title, short name, group,
        /// HTML template, icon and sort index. The custom properties mark the panel as a symbol
        /// provider that users may create by hand. AllowSaveSymbolAndAccountToTemplate lets
        /// templates store the selected symbol and account along with the layout.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            // The shared panel parameters are adjusted to allow drop, without a browser (the panel draws its own
            // caption), before being handed to the plugin info.
            var nativeWindowParameters = NativeWindowParameters.Panel;

            nativeWindowParameters.AllowDrop = true;
            nativeWindowParameters.BrowserUsageType = BrowserUsageType.None;

            return new PluginInfo()
            {
                Name = nameof(LadderViewPanel),
                Title = loc.key("DOM trader"),
                ShortName = "DOM",
                Group = PluginGroup.Trading,
                FolderName = nameof(LadderViewPanel),
                TemplateName = "layoutLadder.html",
                IconName = "LadderViewPanelIcon.ico",
                SortIndex = 30,
                WindowParameters = nativeWindowParameters,
                HelpURL = "https://help.example/trading-panels/dom-trader",
                CustomProperties = new Dictionary<string, object>
                {
                    { "SYMBOL_PROVIDER", true},
                    { "ALLOW_MANUAL_CREATION", true}
                },
                AllowSaveSymbolAndAccountToTemplate = true
            };
        }


        /// <summary>
        /// Toolbar toggle whose Checked state mirrors ladder.CollapseSpread. OnCollapseSpreadClick
        /// pushes clicks to the ladder, and Ladder_CollapseSpreadChanged pushes ladder changes back
        /// to the button.
        /// </summary>
        private ToolBarRendererButtonItem CollapseSpreadBtnController;
        /// <summary>
        /// Combo box for the ladder's AutoCenteringMode. It stays null until Initialize adds it,
        /// which is why Ladder_AutocenterChanged checks it before use.
        /// </summary>
        private ToolbarRendererComboBoxItem autoCenterBehaviourController;
        /// <summary>
        /// Combo box for the ladder's BookType. It is null until Initialize adds it, and
        /// SymbolController_ValueChanged shows it only when the ladder supports an implied book.
        /// </summary>
        private ToolbarRendererComboBoxItem bookTypeController;
        /// <summary>
        /// The one ladder control, created in Initialize and also assigned to ScalperControlBase.
        /// Most members dereference it directly.
        /// </summary>
        private DOMControl ladder;
        /// <summary>
        /// The hotkey that last toggled reduce-only mode. OnKeyUp compares released keys against it
        /// to turn reduce-only off again. It stays null until the first toggle and is never cleared
        /// here.
        /// </summary>
        private HotkeyInformation reduceOnlyHotkeyInfo;
        /// <summary>
        /// Remembers which parts of the panel were visible before the table-only view hid them. It
        /// is saved in templates through the LadderViewState settings group.
        /// </summary>
        private LadderPanelViewState ladderViewState;
        /// <summary>
        /// True while the window has been moved left by OeWidth to make room for a left-aligned
        /// order entry. Ladder_OnLayoutRenderers uses it to apply the shift once and undo it once.
        /// The flag is saved in templates, so a restored layout is not shifted a second time.
        /// </summary>
        private bool shiftedLocationForOLeftOE;
        /// <summary>
        /// The time zone CheckTimeZone last recorded from the ladder. When the ladder's zone
        /// differs from it, the volume analysis columns are refreshed.
        /// </summary>
        private TradingPlatform.BusinessLayer.TimeZone previousTimeZone;

        /// <summary>
        /// The default size is two unit widths by three unit heights. For example, a 300 by 200
        /// unit gives a 600 by 600 panel.
        /// </summary>
        public override Size DefaultSize => new Size(this.UnitSize.Width * 2, this.UnitSize.Height * 3);


        /// <summary>
        /// Static settings for templates. The getter exposes only the close-confirmation flag,
        /// marked visible only in templates. The setter looks that flag up by name and ignores
        /// every other entry; if the flag is absent, the current value is kept.
        /// </summary>
        public static IList<SettingItem> GeneralSettings
        {
            get => new List<SettingItem>() { new SettingItemBoolean(nameof(ShowConfirmationOnClosePanel), ShowConfirmationOnClosePanel) { VisibilityMode = VisibilityMode.OnlyTemplate } };

            set
            {
                var valueHolder = new SettingsHolder(value);

                // The stored value is cast straight to bool, so the entry must hold a boolean.
                if (valueHolder.TryGetValue(nameof(ShowConfirmationOnClosePanel), out var item))
                    ShowConfirmationOnClosePanel = (bool)item.Value;
            }
        }

        /// <summary>
        /// An instance view over the static flag. Setting it on one panel changes it for every DOM
        /// panel.
        /// </summary>
        public override bool UseCloseConfirmation
        {
            get => ShowConfirmationOnClosePanel;
            set => ShowConfirmationOnClosePanel = value;
        }

        /// <summary>
        /// Overrides the source label the base attaches to orders sent from the embedded order
        /// entry.
        /// </summary>
        protected override string OESendingSource => "DOM Embedded OE";


        /// <summary>
        /// The order of steps matters here. base.Initialize runs first, since the toolbar renderer,
        /// level1 bar manager, window and trading buttons used below are base members. The ladder
        /// is created and initialized before any handler is attached. CollapseSpread is set to
        /// false before CollapseSpreadChanged is subscribed, so any notification it raises cannot
        /// reach Ladder_CollapseSpreadChanged, which would dereference the still-null
        /// CollapseSpreadBtnController.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            ladder = new DOMControl(Window, this, FormattedValueProvider);
            ladder.Initialize();
            ladder.CollapseSpread = false;

            // These handlers carry ladder changes to the toolbar. Each one reselects or rechecks
            // the matching toolbar item. Both autocenter events share one handler because it only
            // re-reads AutoCenteringMode.
            ladder.CollapseSpreadChanged += this.Ladder_CollapseSpreadChanged;
            ladder.AutocenterChanged += this.Ladder_AutocenterChanged;
            ladder.AutocenterBehaviourChanged += this.Ladder_AutocenterChanged;
            ladder.BookTypeChanged += this.Ladder_BookTypeChanged;
            // The ladder's layout notification drives the fit-panel-width logic in
            // Ladder_OnLayoutRenderers.
            ladder.OnLayoutRenderers += this.Ladder_OnLayoutRenderers;

            // The ladder asks this panel for menu items through GetContextMenu and then hands the
            // ready menu to ShowContextMenu.
            ladder.ContextMenuReady += this.ShowContextMenu;
            ladder.ContextMenuRequested += this.GetContextMenu;

            // Assigning the ladder as ScalperControlBase makes the base's trading buttons and
            // hotkeys act on it. The two trading-state subscriptions made next are the ones
            // Dispose removes.
            this.ScalperControlBase = this.ladder;
            this.ScalperControlBase.IsMouseTradingLockedChanged += this.MouseTradingLockedChanged;
            this.ScalperControlBase.IsKeyBoardTradingActiveChanged += this.KeyBoardTradingActiveChanged;
            // Applies the current theme once to the newly created control.
            this.ScalperControlBase.OnThemeChanged();

            this.CustomPluginTitle = new SymbolInPluginTitle(this);

            // A leading separator that spaces the panel's own toolbar items from what precedes
            // them.
            this.ToolBarRenderer.AddItem(new ToolBarRendererSeparatorItem { Padding = 5, Size = 20, StartCoord = 5 });

            // An icon-only 20 by 20 toggle for collapsing the spread. Its Checked state is taken
            // from the ladder right after creation, and Localize sets its tooltip.
            this.CollapseSpreadBtnController = this.ToolBarRenderer.AddItem(new ToolBarRendererButtonItem
            {
                Width = 20,
                Height = 20,
                Glyph = "\uE93E",
                GlyphFont = Resources.Fonts.IconsFont16,
                Mode = ToolBarRendererImageButtonItemMode.Icon,
                Padding = 5
            });
            this.CollapseSpreadBtnController.OnMouseClick += this.OnCollapseSpreadClick;
            this.CollapseSpreadBtnController.Checked = ladder.CollapseSpread;

            ((ToolBarRendererImageButtonItem)this.LockMouseTradingButtonViewController).Checked = this.ladder.IsMouseTradingLocked;
            ((ToolBarRendererImageButtonItem)this.enabledKeyBoardTradingButtonItem).Checked = this.ScalperControlBase.IsKeyBoardTradingActive;

            // The autocenter combo. ValueChanged is subscribed before the items are assigned, and
            // then the selection is matched to the ladder's current mode. If no item matches,
            // FirstOrDefault returns null and nothing is selected.
            this.autoCenterBehaviourController = this.ToolBarRenderer.AddItem(new ToolbarRendererComboBoxItem
            {
                Width = 120,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5
            });

            // This handler carries toolbar changes to the ladder: a new selection writes
            // AutoCenteringMode. The ladder's change event then reselects the item holding the
            // same mode.
            this.autoCenterBehaviourController.ValueChanged += this.AutoCenterBehaviourController_ValueChanged;

            var autoCentersItems = new List<ComboItem>
            {
                new ComboItem(loc._("No centering"), AutoCenteringMode.NoCenter),
                new ComboItem(loc._("Auto centering"), AutoCenteringMode.AutoCenter),
                new ComboItem(loc._("Keep in view"), AutoCenteringMode.KeepCenterInView)
            };

            autoCenterBehaviourController.Items = autoCentersItems;
            // Each ComboItem's value is an AutoCenteringMode, so the cast in this lambda holds for
            // every item in the list.
            autoCenterBehaviourController.SelectedItem = autoCenterBehaviourController.Items.FirstOrDefault(it => (AutoCenteringMode)it.Value == this.ladder.AutoCenteringMode);

            // The book-type combo, 90 wide. It lists Combined, Implied and Outright and starts on
            // the ladder's current BookType.
            this.bookTypeController = this.ToolBarRenderer.AddItem(new ToolbarRendererComboBoxItem
            {
                Width = 90,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5
            });

            this.bookTypeController.ValueChanged += this.BookTypeController_ValueChanged;

            List<ComboItem> bookTypeItems = new List<ComboItem>
            {
                new ComboItem(loc._("Combined"), ImplicitOrderBookType.Combined),
                new ComboItem(loc._("Implied"), ImplicitOrderBookType.Implied),
                new ComboItem(loc._("Outright"), ImplicitOrderBookType.Outright)
            };

            this.bookTypeController.Items = bookTypeItems;
            this.bookTypeController.SelectedItem = this.bookTypeController.Items.FirstOrDefault(it => (ImplicitOrderBookType)it.Value == this.ladder.BookType);

            // A fresh view state with nothing saved. The Settings setter may later replace its
            // contents from a template.
            this.ladderViewState = new LadderPanelViewState();
            // Adds a VWAP cell to the Level1 bar. Its callback returns a null value with empty
            // text while the ladder is null or its VWAPValue is NaN or default. Otherwise it
            // returns the raw value together with that value's ToString text.
            this.level1BarManager.AddItem("VWAP", () =>
            {
                var valString = string.Empty;
                object value = null;

                if (this.ladder != null && !this.ladder.VWAPValue.IsNanOrDefault())
                {
                    value = this.ladder.VWAPValue;
                    valString = value.ToString();
                }

                return new ToolbarRendererLevel1DataItem(value, valString);
            });
        }

        /// <summary>
        /// The whole body runs through Window.Invoke and does nothing when there is no window.
        /// Fit-to-content applies only if AdjustPanelWidth is on, AutoSizeColumns is off, the panel
        /// is not in child mode and the window is in Normal state. In every other case width
        /// resizing is re-enabled, the splitter is turned on, and the method returns without
        /// changing the bounds.
        /// </summary>
        private void Ladder_OnLayoutRenderers()
        {
            this.Window?.Invoke(() =>
            {
                var size = this.Window.Size;
                var ladderLocation = this.Window.Position;

                if (!this.ladder.AdjustPanelWidth || this.ladder.AutoSizeColumns || this.ChildMode || this.Window.WindowState != NativeWindowState.Normal)
                {
                    this.Window.DisableWidthResizing = false;
                    if (!this.verticalSplitter.IsEnabled)
                        this.verticalSplitter.IsEnabled = true;
                    return;
                }

                // The width is the total column width plus 6, plus OeWidth when the order entry is
                // shown, plus the Time & Sales window width plus 6 when that is shown; the height
                // is kept. Example: columns 400, order entry 200 and Time & Sales 250, all shown,
                // give 400 + 6 + 200 + 256 = 862. The user cannot then drag the width.
                size = new Size(this.ladder.TotalColumnsWidth + 6 + (this.ShowOe ? this.OeWidth : 0) + (this.ShowTS ? this.tsPlugin.Window.Size.Width + 6 : 0), this.Window.Size.Height);
                this.Window.DisableWidthResizing = true;
                // A left-aligned order entry grows the window to the left, so X moves back by
                // OeWidth. The flag limits this to the first layout after the order entry appears.
                // Example: X 500 with OeWidth 200 gives X 300.
                if (this.OeAlignment == OEAlignment.Left && this.ShowOe)
                {
                    if (!this.shiftedLocationForOLeftOE)
                    {
                        ladderLocation = new Point(this.Window.Position.X - this.OeWidth, this.Window.Position.Y);
                        this.shiftedLocationForOLeftOE = true;
                    }

                }
                else
                {
                    // Once the order entry is hidden or no longer on the left, a recorded shift is
                    // undone by moving X forward by OeWidth. Without a recorded shift, the
                    // position is left as it is.
                    if (this.shiftedLocationForOLeftOE)
                    {
                        ladderLocation = new Point(this.Window.Position.X + this.OeWidth, this.Window.Position.Y);
                        this.shiftedLocationForOLeftOE = false;
                    }
                }
                // Position and size are applied together in one Bounds assignment.
                this.Window.Bounds = new Rectangle(ladderLocation, size);
                // The splitter is enabled exactly when fit-to-content is off. In this branch
                // AdjustPanelWidth is true, so the splitter ends up disabled. It is assigned only
                // when its state differs.
                if (this.verticalSplitter.IsEnabled != !this.ladder.AdjustPanelWidth)
                    this.verticalSplitter.IsEnabled = !this.ladder.AdjustPanelWidth;
            });
        }

        /// <summary>
        /// Each item's value is an ImplicitOrderBookType, and SelectedItem must not be null when
        /// this fires.
        /// </summary>
        private void BookTypeController_ValueChanged()
        {
            this.ladder.BookType = (ImplicitOrderBookType)this.bookTypeController.SelectedItem.Value;
        }

        private void AutoCenterBehaviourController_ValueChanged()
        {
            this.ladder.AutoCenteringMode = (AutoCenteringMode)this.autoCenterBehaviourController.SelectedItem.Value;
        }

        /// <summary>
        /// Builds a new menu on every request from the ladder's current state. Each checkable item
        /// shows the state at the moment the menu opens, and each action sets or flips one
        /// property. The sections, in order, are: symbol lookup, optional rollover, centering, book
        /// type, split columns, column sizing, trading lock, items from the renderer under the
        /// mouse, View, and Settings.
        /// </summary>
        private IEnumerable<NativeMenuItem> GetContextMenu(ScalperMouseNativeEventArgs e)
        {
            var contectMenu = new List<NativeMenuItem>();

            contectMenu.Add(new NativeMenuItem
            {
                Text = loc._("Symbols lookup"),
                Action = (_) => this.SymbolController.ShowLookup()
            });

            contectMenu.Add(new NativeMenuSeparator());

            // The Rollover submenu appears only for symbols that allow rollover. Its items are
            // built by ItemsInitizalizationFunc rather than up front.
            if (this.CurrentSymbol.IsAllowedForRollover())
            {
                contectMenu.Add(new NativeMenuItem
                {
                    Text = loc._("Rollover"),
                    ItemsInitizalizationFunc = () =>
                    {
                        // A null result leaves the submenu without items. Each contract is listed
                        // with its expiration date in short format. The entry equal to the current
                        // symbol is disabled, so the symbol cannot be rolled over onto itself.
                        var cs = Core.Instance.GetSymbolsForRollover(this.CurrentSymbol);

                        if (cs == null)
                            return null;

                        return cs.Select(contract => new NativeMenuItem()
                        {
                            Text = $"{contract.Name} ({contract.ExpirationDate:d})",
                            Enabled = !contract.Equals(this.CurrentSymbol),
                            Action = _ => this.Rollover(new RolloverParameters { SymbolsMap = new Dictionary<Symbol, Symbol> { [this.CurrentSymbol] = contract } })
                        }).ToList();
                    }
                });

                contectMenu.Add(new NativeMenuSeparator());
            }

            // Enabled only when the ladder's CenterDirection is anything but MelviRio.None. The
            // action recenters through ResetScale, as the CenterDOM hotkey does.
            contectMenu.Add(new NativeMenuItem
            {
                Text = loc._("Move to center"),
                Enabled = this.ladder.CenterDirection != MelviRio.None,
                Action = (_) => this.ladder.ResetScale()
            });

            contectMenu.Add(new NativeMenuItem
            {
                Text = loc._("Collapse spread"),
                IsCheckable = true,
                Checked = this.ladder.CollapseSpread,
                Action = (_) => this.ladder.CollapseSpread = !this.ladder.CollapseSpread
            });

            // The three centering choices use the Command click type. Each one is checked by
            // equality with a single mode, so exactly one appears checked.
            contectMenu.Add(new NativeMenuItem
            {
                Text = loc._("Price centering mode"),
                Items = new List<NativeMenuItem>
                {
                    new NativeMenuItem
                    {
                        Text = loc._("No centering"),
                        IsCheckable = true,
                        Checked = this.ladder.AutoCenteringMode == AutoCenteringMode.NoCenter,
                        ClickType = NativeMenuClickType.Command,
                        Action = (_) => this.ladder.AutoCenteringMode = AutoCenteringMode.NoCenter
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Auto centering"),
                        IsCheckable = true,
                        Checked = this.ladder.AutoCenteringMode == AutoCenteringMode.AutoCenter,
                        ClickType = NativeMenuClickType.Command,
                        Action = (_) => this.ladder.AutoCenteringMode = AutoCenteringMode.AutoCenter
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Keep in view"),
                        IsCheckable = true,
                        Checked = this.ladder.AutoCenteringMode == AutoCenteringMode.KeepCenterInView,
                        ClickType = NativeMenuClickType.Command,
                        Action = (_) => this.ladder.AutoCenteringMode = AutoCenteringMode.KeepCenterInView
                    }
                }
            });

            // The book-type submenu appears only when the ladder supports an implied book, the
            // same condition that shows the toolbar combo.
            if (this.ladder.SupportImpliedBook)
            {
                contectMenu.Add(new NativeMenuItem
                {
                    Text = loc._("Book type"),
                    Items = new List<NativeMenuItem>
                    {
                        new NativeMenuItem
                        {
                            Text = loc._("Combined"),
                            IsCheckable = true,
                            Checked = this.ladder.BookType == ImplicitOrderBookType.Combined,
                            ClickType = NativeMenuClickType.Command,
                            Action = (_) => this.ladder.BookType = ImplicitOrderBookType.Combined
                        },
                        new NativeMenuItem
                        {
                            Text = loc._("Implied"),
                            IsCheckable = true,
                            Checked = this.ladder.BookType == ImplicitOrderBookType.Implied,
                            ClickType = NativeMenuClickType.Command,
                            Action = (_) => this.ladder.BookType = ImplicitOrderBookType.Implied
                        },
                        new NativeMenuItem
                        {
                            Text = loc._("Outright"),
                            IsCheckable = true,
                            Checked = this.ladder.BookType == ImplicitOrderBookType.Outright,
                            ClickType = NativeMenuClickType.Command,
                            Action = (_) => this.ladder.BookType = ImplicitOrderBookType.Outright
                        }
                    }
                });
            }

            contectMenu.Add(new NativeMenuSeparator());

            // Each split toggle uses the Application click type and flips one Split property on
            // the ladder. ProcessSettingsVisualGroups reads these same properties to choose
            // between separate bid and ask groups and one combined group in the settings.
            var splitMenuItems = new List<NativeMenuItem>
                {
                    new NativeMenuItem
                    {
                        Text = loc._("Split size columns"),
                        IsCheckable = true,
                        Checked = this.ladder.SplitSizeColumns,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.SplitSizeColumns = !this.ladder.SplitSizeColumns
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Split count columns"),
                        IsCheckable = true,
                        Checked = this.ladder.SplitCountColumns,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.SplitCountColumns = !this.ladder.SplitCountColumns
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Split money columns"),
                        IsCheckable = true,
                        Checked = this.ladder.SplitMoneyColumns,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.SplitMoneyColumns = !this.ladder.SplitMoneyColumns
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Split cumulative size columns"),
                        IsCheckable = true,
                        Checked = this.ladder.SplitCumulativeSizeColumns,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.SplitCumulativeSizeColumns = !this.ladder.SplitCumulativeSizeColumns
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Split cumulative count columns"),
                        IsCheckable = true,
                        Checked = this.ladder.SplitCumulativeCountColumns,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.SplitCumulativeCountColumns = !this.ladder.SplitCumulativeCountColumns
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Split cumulative ($) columns"),
                        IsCheckable = true,
                        Checked = this.ladder.SplitCumulativeMoneyColumns,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.SplitCumulativeMoneyColumns = !this.ladder.SplitCumulativeMoneyColumns
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Split Buy/Sell columns"),
                        IsCheckable = true,
                        Checked = this.ladder.SplitBuySellColumns,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.SplitBuySellColumns = !this.ladder.SplitBuySellColumns
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Split Liquidity changes columns"),
                        IsCheckable = true,
                        Checked = this.ladder.SplitLiquidityChangesColumns,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.SplitLiquidityChangesColumns = !this.ladder.SplitLiquidityChangesColumns
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Split Number of changes columns"),
                        IsCheckable = true,
                        Checked = this.ladder.SplitLiquidityChangesNumbersColumns,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.SplitLiquidityChangesNumbersColumns = !this.ladder.SplitLiquidityChangesNumbersColumns
                    }
                };

            contectMenu.Add(new NativeMenuItem
            {
                Text = loc._("Split columns"),
                Items = splitMenuItems
            });

            contectMenu.Add(new NativeMenuSeparator());

            contectMenu.Add(new NativeMenuItem
            {
                Text = loc._("AutoSize of columns"),
                IsCheckable = true,
                Checked = this.ladder.AutoSizeColumns,
                Action = (_) => this.ladder.AutoSizeColumns = !this.ladder.AutoSizeColumns
            });

            // Fit-to-content is offered only when auto-size is off, the panel is not a child and
            // the window is Normal, the same conditions Ladder_OnLayoutRenderers checks. When they
            // fail, the item shows disabled and unchecked even if AdjustPanelWidth is still true.
            var allowAdjustPanelWidth = !this.ladder.AutoSizeColumns && !this.ChildMode && this.Window.WindowState == NativeWindowState.Normal;

            contectMenu.Add(new NativeMenuItem
            {
                Text = loc._("Fit panel width to content"),
                IsCheckable = true,
                Checked = this.ladder.AdjustPanelWidth && allowAdjustPanelWidth,
                Enabled = allowAdjustPanelWidth,
                Action = (_) => this.ladder.AdjustPanelWidth = !this.ladder.AdjustPanelWidth
            });

            contectMenu.Add(new NativeMenuSeparator());

            // Locking mouse trading is disabled when trading is not allowed for the ladder. The
            // checked state still shows the current lock.
            contectMenu.Add(new NativeMenuItem
            {
                Text = loc._("Lock trading"),
                IsCheckable = true,
                Checked = this.ladder.IsMouseTradingLocked,
                Enabled = this.ladder.IsTradingAllowed,
                Action = (_) => this.ladder.IsMouseTradingLocked = !this.ladder.IsMouseTradingLocked
            });

            var enabled = this.ladder.IsTradingAllowed;
            // The Order entry item takes its checked state from the order-entry toolbar button,
            // and shows unchecked whenever trading is not allowed.
            var orderEntryWindowIsEnabledByHotKey = ((ToolBarRendererImageButtonItem)this.ShowOeBtnController).Checked && enabled;

            // Items for the renderer under the mouse are appended when the ladder returns any; a
            // null result adds nothing.
            var hoverRendereContectMenu = ladder.GetHoverRendererContextMenu(e);
            if (hoverRendereContectMenu != null)
                contectMenu.AddRange(hoverRendereContectMenu);


            // The View submenu toggles panel parts and ladder parts directly. The Position bar
            // item is enabled only when trading is allowed and the position display mode is not
            // Never, and it shows checked only when, in addition, the bar is on. The order-entry
            // and Time & Sales items read their toolbar buttons rather than the ShowOe and ShowTS
            // properties they flip.
            contectMenu.Add(new NativeMenuItem
            {
                Text = loc._("View"),
                Items = new List<NativeMenuItem>
                {
                    new NativeMenuItem
                    {
                        Text = loc._("Order entry"),
                        IsCheckable = true,
                        Checked = orderEntryWindowIsEnabledByHotKey,
                        Enabled = enabled,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ShowOe = !this.ShowOe
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Time & Sales"),
                        IsCheckable = true,
                        Checked = ((ToolBarRendererImageButtonItem)this.ShowTsBtnController).Checked,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ShowTS = !this.ShowTS
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Toolbar"),
                        IsCheckable = true,
                        Checked = this.ShowToolbar,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ShowToolbar = !this.ShowToolbar
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Table header"),
                        IsCheckable = true,
                        Checked = this.ladder.ShowTableHeader,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.ShowTableHeader = !this.ladder.ShowTableHeader
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Level1 panel"),
                        IsCheckable = true,
                        Checked = this.Level1PanelVisible,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.Level1PanelVisible = !this.Level1PanelVisible
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Position bar"),
                        ClickType = NativeMenuClickType.Application,
                        IsCheckable = true,
                        Checked = this.ladder.ShowPositionBar && this.ladder.IsTradingAllowed && this.ladder.PositionInfoDisplayMode != PositionInfoDisplayMode.Never,
                        Enabled = this.ladder.IsTradingAllowed && this.ladder.PositionInfoDisplayMode != PositionInfoDisplayMode.Never,
                        Action = (_) => this.ladder.ShowPositionBar = !this.ladder.ShowPositionBar
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Day map"),
                        IsCheckable = true,
                        Checked = this.ladder.DayMapVisible,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.DayMapVisible = !this.ladder.DayMapVisible
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Day high/low"),
                        IsCheckable = true,
                        Checked = this.ladder.DayHighLowVisible,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.DayHighLowVisible = !this.ladder.DayHighLowVisible
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Highlight daily high/low range"),
                        IsCheckable = true,
                        Checked = this.ladder.DayHighLowZoneVisible,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.DayHighLowZoneVisible = !this.ladder.DayHighLowZoneVisible
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Show totals"),
                        IsCheckable = true,
                        Checked = this.ladder.ShowTotalBar,
                        ClickType = NativeMenuClickType.Application,
                        Action = (_) => this.ladder.ShowTotalBar = !this.ladder.ShowTotalBar
                    }
                }
            });

            // Opens the panel settings on the section named by loc.View.
            contectMenu.Add(new NativeMenuItem
            {
                Text = loc._("Settings"),
                Action = (_) => this.ShowPanelSettings(nameof(loc.View))
            });

            return contectMenu;
        }

        /// <summary>
        /// Carries ladder centering changes to the toolbar combo. The null check covers events
        /// raised before the combo exists. BGisDirty is then called on the toolbar, as in the other
        /// two sync handlers.
        /// </summary>
        private void Ladder_AutocenterChanged()
        {
            if (this.autoCenterBehaviourController != null)
            {
                this.autoCenterBehaviourController.SelectedItem = autoCenterBehaviourController.Items.FirstOrDefault(it => (AutoCenteringMode)it.Value == this.ladder.AutoCenteringMode);
            }
            this.ToolBarRenderer.BGisDirty();
        }

        /// <summary>
        /// Reselects the book-type combo item whose value equals the ladder's BookType; if none
        /// matches, nothing is selected.
        /// </summary>
        private void Ladder_BookTypeChanged()
        {
            if (this.bookTypeController != null)
            {
                this.bookTypeController.SelectedItem = this.bookTypeController.Items.FirstOrDefault(it => (ImplicitOrderBookType)it.Value == this.ladder.BookType);
            }
            this.ToolBarRenderer.BGisDirty();
        }

        /// <summary>
        /// Unlike the other two sync handlers, this one has no null check, so it must not fire
        /// before Initialize has created the button.
        /// </summary>
        private void Ladder_CollapseSpreadChanged()
        {
            this.CollapseSpreadBtnController.Checked = this.ladder.CollapseSpread;
            this.ToolBarRenderer.BGisDirty();
        }

        /// <summary>
        /// Runs after the base and sorts settings into visual groups: View 10, Columns 12, Order
        /// Entry 13, Time &amp; Sales 14, VWAP 15, Colors 40, Position bar 50 and Level1 bar 60,
        /// the number being each group's second argument. Column sub-groups depend on the ladder's
        /// Split flags: split mode gives separate bid and ask groups, otherwise there is one
        /// combined group. The second half then assigns separator groups inside the sections.
        /// </summary>
        public override void ProcessSettingsVisualGroups(IList<SettingItem> settings)
        {
            base.ProcessSettingsVisualGroups(settings);

            var viewGroup = new SettingItemVisualGroup(loc._("View"), 10);
            var columnsGroup = new SettingItemVisualGroup(loc._("Columns"), 12);
            var orderEntryGroup = new SettingItemVisualGroup(loc._("Order Entry"), 13);
            var tsGroup = new SettingItemVisualGroup(loc._("Time & Sales"), 14);
            var vwapGroup = new SettingItemVisualGroup(loc._("VWAP"), 15);

            // Example: with SplitSizeColumns true, ShowBidSize and bidSizeRenderer go under Bids
            // (10) and ShowAskSize and askSizeRenderer under Asks (40). With it false, ShowSize
            // and SizeRenderer share one Bids/Asks group (30). The price group (20) is created
            // either way.
            if (this.ladder.SplitSizeColumns)
            {
                var bidSizeGroup = new SettingItemVisualGroup(loc._("Bids"), 10, columnsGroup);
                settings.ApplyVisualGroup(bidSizeGroup, "ShowBidSize");
                settings.ApplyVisualGroup(bidSizeGroup, "Columns", "bidSizeRenderer");
            }

            var priceGroup = new SettingItemVisualGroup(loc._("Price"), 20, columnsGroup);

            if (!this.ladder.SplitSizeColumns)
            {
                var sizeGroup = new SettingItemVisualGroup(loc._("Bids/Asks"), 30, columnsGroup);
                settings.ApplyVisualGroup(sizeGroup, "ShowSize");
                settings.ApplyVisualGroup(sizeGroup, "Columns", "SizeRenderer");
            }

            if (this.ladder.SplitSizeColumns)
            {
                var askSizeRendererGroup = new SettingItemVisualGroup(loc._("Asks"), 40, columnsGroup);
                settings.ApplyVisualGroup(askSizeRendererGroup, "ShowAskSize");
                settings.ApplyVisualGroup(askSizeRendererGroup, "Columns", "askSizeRenderer");
            }

            // Split counts put the bid group at 9 and the ask group at 41, on either side of the
            // combined count key 31 used when counts are not split.
            if (this.ladder.SplitCountColumns)
            {
                var bidCountRenderer = new SettingItemVisualGroup(loc._("Bids Count"), 9, columnsGroup);
                settings.ApplyVisualGroup(bidCountRenderer, "ShowBidCount");
                settings.ApplyVisualGroup(bidCountRenderer, "Columns", "bidCountRenderer");

                var askCountRenderer = new SettingItemVisualGroup(loc._("Asks Count"), 41, columnsGroup);
                settings.ApplyVisualGroup(askCountRenderer, "ShowAskCount");
                settings.ApplyVisualGroup(askCountRenderer, "Columns", "askCountRenderer");
            }

            if (!this.ladder.SplitCountColumns)
            {
                var countGroup = new SettingItemVisualGroup(loc._("Bids/Asks Count"), 31, columnsGroup);
                settings.ApplyVisualGroup(countGroup, "ShowCount");
                settings.ApplyVisualGroup(countGroup, "Columns", "CountRenderer");
            }

            // Split money columns put the bid group at 8 and the ask group at 42; unsplit, a
            // single group at 32 is used.
            if (this.ladder.SplitMoneyColumns)
            {
                var bidMoneyGroup = new SettingItemVisualGroup(loc._("Bids ($)"), 8, columnsGroup);
                settings.ApplyVisualGroup(bidMoneyGroup, "ShowBidMoney");
                settings.ApplyVisualGroup(bidMoneyGroup, "Columns", "bidMoneyRenderer");

                var askMoneyGroup = new SettingItemVisualGroup(loc._("Asks ($)"), 42, columnsGroup);
                settings.ApplyVisualGroup(askMoneyGroup, "ShowAskMoney");
                settings.ApplyVisualGroup(askMoneyGroup, "Columns", "askMoneyRenderer");
            }

            if (!this.ladder.SplitMoneyColumns)
            {
                var moneyGroup = new SettingItemVisualGroup(loc._("Bids/Asks ($)"), 32, columnsGroup);
                settings.ApplyVisualGroup(moneyGroup, "ShowMoney");
                settings.ApplyVisualGroup(moneyGroup, "Columns", "MoneyRenderer");
            }

            // The cumulative groups use keys 32 to 40, which overlap keys of the money and
            // ask-size groups created above. Entries with equal keys are left to the settings view
            // to order.
            if (this.ladder.SplitCumulativeSizeColumns)
            {
                var cumulativeBidSizeGroup = new SettingItemVisualGroup(loc._("Cumulative bids size"), 32, columnsGroup);
                settings.ApplyVisualGroup(cumulativeBidSizeGroup, "ShowCumulativeBid");
                settings.ApplyVisualGroup(cumulativeBidSizeGroup, "Columns", "cumulativeBidRenderer");

                var cumulativeAskSizeGroup = new SettingItemVisualGroup(loc._("Cumulative asks size"), 33, columnsGroup);
                settings.ApplyVisualGroup(cumulativeAskSizeGroup, "ShowCumulativeAsk");
                settings.ApplyVisualGroup(cumulativeAskSizeGroup, "Columns", "cumulativeAskRenderer");
            }

            if (!this.ladder.SplitCumulativeSizeColumns)
            {
                var cumulativeSizeGroup = new SettingItemVisualGroup(loc._("Bids/Asks cumulative size"), 34, columnsGroup);
                settings.ApplyVisualGroup(cumulativeSizeGroup, "ShowCumulative");
                settings.ApplyVisualGroup(cumulativeSizeGroup, "Columns", "cumulativeRenderer");
            }

            if (this.ladder.SplitCumulativeCountColumns)
            {
                var cumulativeBidCountGroup = new SettingItemVisualGroup(loc._("Cumulative bids count"), 35, columnsGroup);
                settings.ApplyVisualGroup(cumulativeBidCountGroup, "ShowCumulativeBidCount");
                settings.ApplyVisualGroup(cumulativeBidCountGroup, "Columns", "cumulativeBidCountRenderer");

                var cumulativeAskCountGroup = new SettingItemVisualGroup(loc._("Cumulative asks count"), 36, columnsGroup);
                settings.ApplyVisualGroup(cumulativeAskCountGroup, "ShowCumulativeAskCount");
                settings.ApplyVisualGroup(cumulativeAskCountGroup, "Columns", "cumulativeAskCountRenderer");
            }

            if (!this.ladder.SplitCumulativeCountColumns)
            {
                var cumulativeCountGroup = new SettingItemVisualGroup(loc._("Bids/Asks cumulative count"), 37, columnsGroup);
                settings.ApplyVisualGroup(cumulativeCountGroup, "ShowCumulativeCount");
                settings.ApplyVisualGroup(cumulativeCountGroup, "Columns", "cumulativeCountRenderer");
            }

            if (this.ladder.SplitCumulativeMoneyColumns)
            {
                var cumulativeBidMoneyGroup = new SettingItemVisualGroup(loc._("Cumulative bids ($)"), 38, columnsGroup);
                settings.ApplyVisualGroup(cumulativeBidMoneyGroup, "ShowCumulativeBidMoney");
                settings.ApplyVisualGroup(cumulativeBidMoneyGroup, "Columns", "cumulativeBidMoneyRenderer");

                var cumulativeAskMoneyGroup = new SettingItemVisualGroup(loc._("Cumulative asks ($)"), 39, columnsGroup);
                settings.ApplyVisualGroup(cumulativeAskMoneyGroup, "ShowCumulativeAskMoney");
                settings.ApplyVisualGroup(cumulativeAskMoneyGroup, "Columns", "cumulativeAskMoneyRenderer");
            }

            if (!this.ladder.SplitCumulativeMoneyColumns)
            {
                var cumulativeMoneyGroup = new SettingItemVisualGroup(loc._("Bids/Asks cumulative ($)"), 40, columnsGroup);
                settings.ApplyVisualGroup(cumulativeMoneyGroup, "ShowCumulativeMoney");
                settings.ApplyVisualGroup(cumulativeMoneyGroup, "Columns", "cumulativeMoneyRenderer");
            }

            // Unsplit Buy/Sell uses one group at 6. Split mode uses Buy at 6 and Sell at 45.
            // Exactly one of the two branches applies.
            if (!this.ladder.SplitBuySellColumns)
            {
                var buySellGroup = new SettingItemVisualGroup(loc._("Buy/Sell"), 6, columnsGroup);
                settings.ApplyVisualGroup(buySellGroup, "Columns", "TraidingRendererBuySell");
                settings.ApplyVisualGroup(buySellGroup, "ShowBuySell");
            }

            if (this.ladder.SplitBuySellColumns)
            {
                var buyGroup = new SettingItemVisualGroup(loc._("Buy"), 6, columnsGroup);
                settings.ApplyVisualGroup(buyGroup, "Columns", "TraidingRendererBuy");
                settings.ApplyVisualGroup(buyGroup, "ShowBuy");
            }

            if (this.ladder.SplitBuySellColumns)
            {
                var sellGroup = new SettingItemVisualGroup(loc._("Sell"), 45, columnsGroup);
                settings.ApplyVisualGroup(sellGroup, "Columns", "TraidingRendererSell");
                settings.ApplyVisualGroup(sellGroup, "ShowSell");
            }

            // The liquidity-change and number-of-changes columns follow the same pattern: split
            // bids at 7, combined at 10, split asks at 15.
            if (this.ladder.SplitLiquidityChangesColumns)
            {
                var bidsChangesLiquidityColumns = new SettingItemVisualGroup(loc._("Bids Liquidity changes"), 7, columnsGroup);
                settings.ApplyVisualGroup(bidsChangesLiquidityColumns, "ShowBidLiquidityChanges");
                settings.ApplyVisualGroup(bidsChangesLiquidityColumns, "Columns", "BidLiquidityChangesRenderer");
            }

            if (!this.ladder.SplitLiquidityChangesColumns)
            {
                var changesLiquidityColumns = new SettingItemVisualGroup(loc._("Liquidity Changes"), 10, columnsGroup);
                settings.ApplyVisualGroup(changesLiquidityColumns, "ShowLiquidityChanges");
                settings.ApplyVisualGroup(changesLiquidityColumns, "Columns", "LiquidityChangesRenderer");
            }

            if (this.ladder.SplitLiquidityChangesColumns)
            {
                var asksChangesLiquidityColumns = new SettingItemVisualGroup(loc._("Asks Liquidity changes"), 15, columnsGroup);
                settings.ApplyVisualGroup(asksChangesLiquidityColumns, "ShowAskLiquidityChanges");
                settings.ApplyVisualGroup(asksChangesLiquidityColumns, "Columns", "AskLiquidityChangesRenderer");
            }

            if (this.ladder.SplitLiquidityChangesNumbersColumns)
            {
                var bidsNumberOfChangesColumns = new SettingItemVisualGroup(loc._("Bids Number of Changes"), 7, columnsGroup);
                settings.ApplyVisualGroup(bidsNumberOfChangesColumns, "ShowBidLiquidityChangesNumbers");
                settings.ApplyVisualGroup(bidsNumberOfChangesColumns, "Columns", "BidLiquidityChangesNumbersRenderer");
            }

            if (!this.ladder.SplitLiquidityChangesNumbersColumns)
            {
                var numberOfChangesColumns = new SettingItemVisualGroup(loc._("Number of Changes"), 10, columnsGroup);
                settings.ApplyVisualGroup(numberOfChangesColumns, "ShowLiquidityChangesNumbers");
                settings.ApplyVisualGroup(numberOfChangesColumns, "Columns", "LiquidityChangesNumberRenderer");
            }

            if (this.ladder.SplitLiquidityChangesNumbersColumns)
            {
                var asksNumberOfChangesColumns = new SettingItemVisualGroup(loc._("Asks Number of Changes"), 15, columnsGroup);
                settings.ApplyVisualGroup(asksNumberOfChangesColumns, "ShowAskLiquidityChangesNumbers");
                settings.ApplyVisualGroup(asksNumberOfChangesColumns, "Columns", "AskLiquidityChangesNumbersRenderer");
            }

            // These column groups are created for every state of the Split flags. The comment and
            // external-comment groups all share key 80.
            var commentsGroup = new SettingItemVisualGroup(loc._("Comments"), 80, columnsGroup);
            var externalCommentsGroup1 = new SettingItemVisualGroup(loc._("External comments 1"), 80, columnsGroup);
            var externalCommentsGroup2 = new SettingItemVisualGroup(loc._("External comments 2"), 80, columnsGroup);
            var externalCommentsGroup3 = new SettingItemVisualGroup(loc._("External comments 3"), 80, columnsGroup);
            var externalCommentsGroup4 = new SettingItemVisualGroup(loc._("External comments 4"), 80, columnsGroup);
            var externalCommentsGroup5 = new SettingItemVisualGroup(loc._("External comments 5"), 80, columnsGroup);
            var lastTradeSizeColumns = new SettingItemVisualGroup(loc._("Last Trade Size"), 90, columnsGroup);
            var sellTradeSizeColumns = new SettingItemVisualGroup(loc._("Bid Trade Size"), 100, columnsGroup);
            var buyTradeSizeColumns = new SettingItemVisualGroup(loc._("Ask Trade Size"), 110, columnsGroup);
            var imbalanceColumns = new SettingItemVisualGroup(loc._("Imbalance"), 130, columnsGroup);
            var profitLossColumns = new SettingItemVisualGroup(loc._("Profit & Loss"), 135, columnsGroup);
            var volumeAnalysisColumns1 = new SettingItemVisualGroup(loc._("Profile 1"), 140, columnsGroup);
            var volumeAnalysisColumns2 = new SettingItemVisualGroup(loc._("Profile 2"), 150, columnsGroup);
            var volumeAnalysisColumns3 = new SettingItemVisualGroup(loc._("Profile 3"), 160, columnsGroup);
            var volumeAnalysisColumns4 = new SettingItemVisualGroup(loc._("Profile 4"), 170, columnsGroup);
            var volumeAnalysisColumns5 = new SettingItemVisualGroup(loc._("Profile 5"), 180, columnsGroup);
            var clusterColumns = new SettingItemVisualGroup(loc._("Cluster"), 190, columnsGroup);

            var stylesCSI = new SettingItemVisualGroup(loc._("Colors"), 40);
            var positionBarCSI = new SettingItemVisualGroup(loc._("Position bar"), 50);
            var level1BarCSI = new SettingItemVisualGroup(loc._("Level1 bar"), 60);

            // View collects the grid type, the high/low renderer visibility, the model settings
            // with three of their children, formatted value provider settings and the recent
            // cumulative levels cache.
            settings.ApplyVisualGroup(viewGroup, "GridType");
            settings.ApplyVisualGroup(viewGroup, "ScalperHighLowRenderer.Visible");
            settings.ApplyVisualGroup(viewGroup, "ModelSettings");
            settings.ApplyVisualGroup(viewGroup, "ModelSettings", "VolumeAnalysisFilterVolume");
            settings.ApplyVisualGroup(viewGroup, "ModelSettings", "CustomSession");
            settings.ApplyVisualGroup(viewGroup, "ModelSettings", "DeltaCalculationType");
            settings.ApplyVisualGroup(viewGroup, "FormattedValueProviderSI");
            settings.ApplyVisualGroup(viewGroup, "RecentCumulativeLevelsCache");

            settings.ApplyVisualGroup(stylesCSI, "Colors");
            settings.ApplyVisualGroup(positionBarCSI, "PositionInfoRenderer");
            settings.ApplyVisualGroup(imbalanceColumns, "ShowImbalance");
            settings.ApplyVisualGroup(imbalanceColumns, "Columns", "imbalanceRenderer");
            settings.ApplyVisualGroup(commentsGroup, "ShowComments");
            settings.ApplyVisualGroup(commentsGroup, "Columns", "commentsRenderer");

            settings.ApplyVisualGroup(externalCommentsGroup1, "ShowExternalComments1");
            settings.ApplyVisualGroup(externalCommentsGroup1, "Columns", "externalCommentsRenderer1");
            settings.ApplyVisualGroup(externalCommentsGroup2, "ShowExternalComments2");
            settings.ApplyVisualGroup(externalCommentsGroup2, "Columns", "externalCommentsRenderer2");
            settings.ApplyVisualGroup(externalCommentsGroup3, "ShowExternalComments3");
            settings.ApplyVisualGroup(externalCommentsGroup3, "Columns", "externalCommentsRenderer3");
            settings.ApplyVisualGroup(externalCommentsGroup4, "ShowExternalComments4");
            settings.ApplyVisualGroup(externalCommentsGroup4, "Columns", "externalCommentsRenderer4");
            settings.ApplyVisualGroup(externalCommentsGroup5, "ShowExternalComments5");
            settings.ApplyVisualGroup(externalCommentsGroup5, "Columns", "externalCommentsRenderer5");
            settings.ApplyVisualGroup(lastTradeSizeColumns, "ShowLTS");
            settings.ApplyVisualGroup(lastTradeSizeColumns, "LTStype");
            settings.ApplyVisualGroup(lastTradeSizeColumns, "Columns", "lastTradeSizeRenderer");
            settings.ApplyVisualGroup(sellTradeSizeColumns, "ShowRecentBidCumulative");
            settings.ApplyVisualGroup(sellTradeSizeColumns, "Columns", "sellTradeSizeRenderer");
            settings.ApplyVisualGroup(buyTradeSizeColumns, "ShowRecentAskCumulative");
            settings.ApplyVisualGroup(buyTradeSizeColumns, "Columns", "buyTradeSizeRenderer");

            settings.ApplyVisualGroup(priceGroup, "Columns", "PriceRenderer");
            settings.ApplyVisualGroup(priceGroup, "ShowPrice");

            settings.ApplyVisualGroup(profitLossColumns, "Columns", "profitLossRenderer");
            settings.ApplyVisualGroup(profitLossColumns, "ShowProfitLoss");
            settings.ApplyVisualGroup(volumeAnalysisColumns1, "Columns", "volumeAnalysisRenderer1");
            settings.ApplyVisualGroup(volumeAnalysisColumns2, "Columns", "volumeAnalysisRenderer2");
            settings.ApplyVisualGroup(volumeAnalysisColumns3, "Columns", "volumeAnalysisRenderer3");
            settings.ApplyVisualGroup(volumeAnalysisColumns4, "Columns", "volumeAnalysisRenderer4");
            settings.ApplyVisualGroup(volumeAnalysisColumns5, "Columns", "volumeAnalysisRenderer5");
            settings.ApplyVisualGroup(clusterColumns, "Columns", "clusterColumnRenderer");

            // OE
            settings.ApplyVisualGroup(orderEntryGroup, "ShowOE");
            // Order entry gets the quantity buttons, the oeSettings group, its actions group, and
            // each action together with its .show child, one ApplyVisualGroup call per path.
            settings.ApplyVisualGroup(orderEntryGroup, "OEQtyButtons");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "sell_ask", "sell_ask.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "sell_bid", "sell_bid.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "sell_mkt", "sell_mkt.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "buy_ask", "buy_ask.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "buy_bid", "buy_bid.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "buy_mkt", "buy_mkt.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "flatten", "flatten.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "break_even", "break_even.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "closepositions", "closepositions.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "reverse", "reverse.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "cancelorders", "cancelorders.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "cancelbuy", "cancelbuy.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "cancelsell", "cancelsell.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "cancellimit", "cancellimit.show");
            settings.ApplyVisualGroup(orderEntryGroup, "oeSettings", "actions", "cancelstop", "cancelstop.show");

            // TS
            settings.ApplyVisualGroup(tsGroup, "ShowTS");
            // table
            if ((settings.GetItemByPath("tsSettings") as SettingItemGroup) is SettingItemGroup tsSettings)
                foreach (var itm in ((IList<SettingItem>)tsSettings.Value).Where(i => i.Name != "Table"))
                    settings.ApplyVisualGroup(tsGroup, "tsSettings", itm.Name);
            // table columns
            if ((settings.GetItemByPath("tsSettings", "Table") as SettingItemGroup) is SettingItemGroup tsTable)
                foreach (var itm in ((IList<SettingItem>)tsTable.Value).Where(i => i.Name != "Columns"))
                    settings.ApplyVisualGroup(tsGroup, "tsSettings", "Table", itm.Name);
            // table columns
            if ((settings.GetItemByPath("tsSettings", "Table", "Columns") as SettingItemGroup) is SettingItemGroup tsTableColumns)
                foreach (var itm in ((IList<SettingItem>)tsTableColumns.Value).Where(i => i.VisibilityMode != VisibilityMode.OnlyTemplate))
                {
                    // Time & Sales settings are grouped at three depths: the children of
                    // tsSettings except Table, the children of Table except Columns, and each
                    // table column not limited to templates. Each column gets its own sub-group,
                    // named by the localized column name and nested in the T&S group, holding all
                    // of that column's fields. Any level whose group is absent or not a
                    // SettingItemGroup is skipped.
                    var tmsTableColumnNameVGrp = new SettingItemVisualGroup(loc._(itm.Name), parent: tsGroup);
                    foreach (var f in (IList<SettingItem>)itm.Value)
                        settings.ApplyVisualGroup(tmsTableColumnNameVGrp, "tsSettings", "Table", "Columns", itm.Name, f.Name);
                }

            // VWAP
            settings.ApplyVisualGroup(vwapGroup, "ModelSettings", "VwapDataModel");
            // VWAP takes the aggregation, main and standard-deviation model settings, plus the
            // VWAP style settings kept under the price renderer.
            settings.ApplyVisualGroup(vwapGroup, "ModelSettings", "VwapDataModel", "Aggregation");
            settings.ApplyVisualGroup(vwapGroup, "ModelSettings", "VwapDataModel", "VwapMainSettings");
            settings.ApplyVisualGroup(vwapGroup, "ModelSettings", "VwapDataModel", "VwapStdSettings");
            settings.ApplyVisualGroup(vwapGroup, "Columns", "PriceRenderer", "VwapStyleSettings");
            settings.ApplyVisualGroup(level1BarCSI, "Level1BarSettings");

            // From here on, items are placed in separator groups inside their sections. The
            // untitled separators carry only their numeric key.
            var separatorWithoutTitle = new SettingItemSeparatorGroup(string.Empty, 0);
            var groupSeparatorWithoutTitle = new SettingItemSeparatorGroup(string.Empty, 10);

            var parametersGroup = new SettingItemSeparatorGroup("Style", 20);
            var labelsSeparatorGroup = new SettingItemSeparatorGroup("Labels", 25);
            var ladderViewSettingsGroup = new SettingItemSeparatorGroup(string.Empty, 30);
            var placeInQueueSettingsGroup = new SettingItemSeparatorGroup("Position in queue", 32);
            var bookTypeBindingSettingsGroup = new SettingItemSeparatorGroup(string.Empty, 35);
            var volumeAnalysisSettingsGroup = new SettingItemSeparatorGroup(loc._("Volume Analysis"), 39);
            var liquidityChangesSettingsGroup = new SettingItemSeparatorGroup(loc._("Liquidity changes"), 40);
            var otherSeparatorGroup = new SettingItemSeparatorGroup(string.Empty, 41);

            // Recursive. Every item that has no separator group, together with its nested items,
            // is given the other group (41). An item that already has a group is skipped along
            // with its whole subtree. This runs before the explicit assignments below, so those
            // assignments override the default for the items they name.
            void SetOtherSeparatorGroup(IEnumerable<SettingItem> items)
            {
                foreach (var item in items)
                {
                    if (item.SeparatorGroup != null)
                        continue;
                    item.SeparatorGroup = otherSeparatorGroup;

                    if (item.Value is IEnumerable<SettingItem> subItems)
                        SetOtherSeparatorGroup(subItems);
                }
            }

            SetOtherSeparatorGroup(settings);

            // The custom title goes into the untitled group with key 0. Each lookup below is
            // skipped when the item is not found.
            var title = settings.GetItemByPath(nameof(CustomTitle));
            if (title != null)
                title.SeparatorGroup = separatorWithoutTitle;

            // The grid, font and table-color items are gathered under the Style separator (20).
            var gridColor = settings.GetItemByName("GridColor");
            if (gridColor != null)
                gridColor.SeparatorGroup = parametersGroup;

            var gridType = settings.GetItemByName("GridType");

            if (gridType != null)
                gridType.SeparatorGroup = parametersGroup;

            var mainTextFont = settings.GetItemByPath("GeneralSettingsGroup", "ScalperGeneralSettings.MainTextFont");
            if (mainTextFont != null)
                mainTextFont.SeparatorGroup = parametersGroup;

            var tableColors = settings.GetItemByPath("GeneralSettingsGroup", "TableColors");
            if (tableColors != null)
                tableColors.SeparatorGroup = parametersGroup;

            var useAlternativeColoring = settings.GetItemByPath("GeneralSettingsGroup", "UseAlternativeColoring");
            if (useAlternativeColoring != null)
                useAlternativeColoring.SeparatorGroup = parametersGroup;

            var alternativeTableColors = settings.GetItemByPath("GeneralSettingsGroup", "AlternativeTableColors");
            if (alternativeTableColors != null)
                alternativeTableColors.SeparatorGroup = parametersGroup;

            // Tick size, session, price-cut, redraw-delay, scroll and session-template items share
            // the untitled separator with key 10.
            var useCustomTickSizeGrop = settings.GetItemByPath("ModelSettings", "UseCustomTickSize");
            if (useCustomTickSizeGrop != null)
                useCustomTickSizeGrop.SeparatorGroup = groupSeparatorWithoutTitle;

            var customTickSizeGrop = settings.GetItemByPath("ModelSettings", "CustomTickSize");
            if (customTickSizeGrop != null)
                customTickSizeGrop.SeparatorGroup = groupSeparatorWithoutTitle;

            var sessionContainerGrop = settings.GetItemByPath("ModelSettings", "SessionContainer");
            if (sessionContainerGrop != null)
                sessionContainerGrop.SeparatorGroup = groupSeparatorWithoutTitle;

            var cutPriceGrop = settings.GetItemByPath("ModelSettings", "CutPrice");
            if (cutPriceGrop != null)
                cutPriceGrop.SeparatorGroup = groupSeparatorWithoutTitle;

            var cutDigitsCountGrop = settings.GetItemByPath("ModelSettings", "CutDigitsCount");
            if (cutDigitsCountGrop != null)
                cutDigitsCountGrop.SeparatorGroup = groupSeparatorWithoutTitle;

            var redrawDelayMsSetting = settings.GetItemByPath("GeneralSettingsGroup", "RedrawDelayMs");
            if (redrawDelayMsSetting != null)
                redrawDelayMsSetting.SeparatorGroup = groupSeparatorWithoutTitle;

            var ticksToScroll = settings.GetItemByPath("GeneralSettingsGroup", "TicksToScroll");
            if (ticksToScroll != null)
                ticksToScroll.SeparatorGroup = groupSeparatorWithoutTitle;

            var sessionsTemplateSi = settings.GetItemByPath("ModelSettings", "sessionsTemplate");
            if (sessionsTemplateSi != null)
                sessionsTemplateSi.SeparatorGroup = groupSeparatorWithoutTitle;

            // The split-size and number-of-levels items go under the untitled separator with key
            // 30.
            var splitSizeColumn = settings.GetItemByPath("SplitSizeColumns");
            if (splitSizeColumn != null)
                splitSizeColumn.SeparatorGroup = ladderViewSettingsGroup;

            var noOfLevels = settings.GetItemByPath("ModelSettings", "NumberOfLevels");
            if (noOfLevels != null)
                noOfLevels.SeparatorGroup = ladderViewSettingsGroup;

            // Both position-in-queue items go under the Position in queue separator (32).
            var positionInQueueType = settings.GetItemByPath("ModelSettings", "PositionInQueueType");
            if (positionInQueueType != null)
                positionInQueueType.SeparatorGroup = placeInQueueSettingsGroup;

            var positionInQueueDisplayingType = settings.GetItemByPath("ModelSettings", "PositionInQueueDisplayingType");
            if (positionInQueueDisplayingType != null)
                positionInQueueDisplayingType.SeparatorGroup = placeInQueueSettingsGroup;

            // The volume-analysis filter, custom session and delta calculation items go under the
            // Volume Analysis separator (39).
            var defVol = settings.GetItemByPath("ModelSettings", "VolumeAnalysisFilterVolume");
            if (defVol != null)
                defVol.SeparatorGroup = volumeAnalysisSettingsGroup;

            var customSession = settings.GetItemByPath("ModelSettings", "CustomSession");
            if (customSession != null)
                customSession.SeparatorGroup = volumeAnalysisSettingsGroup;

            var type = settings.GetItemByPath("ModelSettings", "DeltaCalculationType");
            if (type != null)
                type.SeparatorGroup = volumeAnalysisSettingsGroup;

            // Only top-level items whose names start with Abbreviations move to the Labels
            // separator; nested items keep the group given earlier.
            foreach (var item in settings.Where(i => i.Name.StartsWith("Abbreviations")))
                item.SeparatorGroup = labelsSeparatorGroup;
        }

        /// <summary>
        /// The base is localized first, then the collapse-spread tooltip, the ladder's own texts
        /// and the title. The button is used without a null check, so this must run after
        /// Initialize.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            this.CollapseSpreadBtnController.Tooltip = loc._("Collapse spread");
            this.ladder?.Localize();
            this.UpdateTitle();
        }

        /// <summary>
        /// Extends the base settings with three entries: the close-confirmation flag with its label
        /// and key 100, the table-only view state, and the left-order-entry shift flag. The last
        /// two are visible only in templates.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;
                settings.Add(new SettingItemBoolean(nameof(ShowConfirmationOnClosePanel), this.UseCloseConfirmation, 100) { Text = loc._("Confirm on panel's close") });
                settings.Add(new SettingItemGroup("LadderViewState", this.ladderViewState.Settings)
                {
                    VisibilityMode = VisibilityMode.OnlyTemplate
                });
                settings.Add(new SettingItemBoolean(nameof(shiftedLocationForOLeftOE), this.shiftedLocationForOLeftOE) { VisibilityMode = VisibilityMode.OnlyTemplate });
                return settings;
            }
            // Base settings are applied first, then the entries this class adds. Any entry that is
            // absent leaves its field unchanged.
            set
            {
                var valueHolder = new SettingsHolder(value);

                base.Settings = value;

                // The formatted value provider settings are applied only when the entry exists and
                // holds a list.
                if (valueHolder.TryGetValue("FormattedValueProviderSI", out var fvpitem) && fvpitem.Value is IList<SettingItem> fvpSettings)
                {
                    this.FormattedValueProvider.Settings = fvpSettings;
                }

                if (valueHolder.TryGetValue(nameof(ShowConfirmationOnClosePanel), out var item))
                {
                    // The close-confirmation flag is taken only when its change reason is
                    // Manually; values arriving with any other reason are ignored.
                    if (item.ValueChangingReason == SettingItemValueChangingReason.Manually)
                        this.UseCloseConfirmation = (bool)item.Value;
                }

                if (valueHolder.TryGetValue("LadderViewState", out item))
                {
                    if (item.Value is IList<SettingItem> settings)
                        this.ladderViewState.Settings = settings;
                }

                // The value is cast straight to bool, so the entry must hold a boolean.
                if (valueHolder.TryGetValue(nameof(this.shiftedLocationForOLeftOE), out item))
                    this.shiftedLocationForOLeftOE = (bool)item.Value;
            }
        }
        /// <summary>
        /// Returns the base settings with CommentsGroupSI removed from the comments renderer, so
        /// that item is not stored in the layout. Each lookup level is optional: if Columns,
        /// commentsRenderer or the item itself is absent, the settings pass through unchanged.
        /// </summary>
        public override IList<SettingItem> SettingsToLayout
        {
            get
            {
                var settings = base.Settings;

                if (settings.TryGetItemByName("Columns", out var columns) && columns.Value is IList<SettingItem> columnSettings)
                {
                    if (columnSettings.TryGetItemByName("commentsRenderer", out var commentRenderer) && commentRenderer.Value is IList<SettingItem> commentRendererSettings)
                    {
                        if (commentRendererSettings.TryGetItemByName("CommentsGroupSI", out var si))
                        {
                            commentRendererSettings.Remove(si);
                        }
                    }
                }
                return settings;
            }
        }

        /// <summary>
        /// Applying a template uses the same filter as saving one, so CommentsGroupSI is dropped in
        /// both directions.
        /// </summary>
        protected override IList<SettingItem> FilterSettingsBeforeApplyTemplate(IList<SettingItem> settings)
        {
            return this.FilterPluginSettingsBeforeSavingIntoTemplate(settings);
        }

        /// <summary>
        /// Removes CommentsGroupSI in place from the list passed in and returns that same list.
        /// </summary>
        public override IList<SettingItem> FilterPluginSettingsBeforeSavingIntoTemplate(IList<SettingItem> settings)
        {
            if (settings.TryGetItemByName("Columns", out var columns) && columns.Value is IList<SettingItem> columnSettings)
            {
                if (columnSettings.TryGetItemByName("commentsRenderer", out var commentRenderer) && commentRenderer.Value is IList<SettingItem> commentRendererSettings)
                {
                    if (commentRendererSettings.TryGetItemByName("CommentsGroupSI", out var si))
                    {
                        commentRendererSettings.Remove(si);
                    }
                }
            }
            return settings;
        }

        private void OnCollapseSpreadClick(ToolBarRendererBaseItem item)
        {
            this.ladder.CollapseSpread = !this.ladder.CollapseSpread;
        }

        /// <summary>
        /// The settings under CurrentSymbol are cached before the base handler runs and read back
        /// for CurrentSymbol after it. When the base changes the symbol, the old symbol's settings
        /// are therefore stored and the new one's restored. Example: switching from A to B stores
        /// A's settings; switching back to A reapplies them. Nothing is cached while the plugin is
        /// stopping.
        /// </summary>
        protected override void SymbolController_ValueChanged()
        {
            if (this.CurrentSymbol != null && this.PluginState != PluginState.Stopping)
                SettingsForSymbolCache[this.CurrentSymbol] = this.SettingsForSymbol;

            base.SymbolController_ValueChanged();

            if (this.CurrentSymbol != null && SettingsForSymbolCache.ContainsKey(this.CurrentSymbol))
                this.Settings = SettingsForSymbolCache[this.CurrentSymbol];

            // The mouse-lock and keyboard-trading buttons are hidden when there is no symbol or
            // the symbol is an Index. The keyboard button copies the mouse-lock button's
            // visibility.
            this.LockMouseTradingButtonViewController.Visible = this.CurrentSymbol != null && this.CurrentSymbol?.SymbolType != SymbolType.Index;
            this.enabledKeyBoardTradingButtonItem.Visible = this.LockMouseTradingButtonViewController.Visible;

            if (this.bookTypeController != null)
            {
                this.bookTypeController.Visible = this.ladder.SupportImpliedBook;
            }
        }

        /// <summary>
        /// Caches the current symbol's settings under the same stopping check used on symbol
        /// change. It then removes the two trading-state handlers added in Initialize before the
        /// base is disposed.
        /// </summary>
        public override void Dispose()
        {
            if (this.CurrentSymbol != null && this.PluginState != PluginState.Stopping)
                SettingsForSymbolCache[this.CurrentSymbol] = this.SettingsForSymbol;

            if (this.ScalperControlBase != null)
            {
                this.ScalperControlBase.IsMouseTradingLockedChanged -= this.MouseTradingLockedChanged;
                this.ScalperControlBase.IsKeyBoardTradingActiveChanged -= this.KeyBoardTradingActiveChanged;
            }

            base.Dispose();
        }

        /// <summary>
        /// After the base updates its settings, the ladder's time zone is checked for a change.
        /// </summary>
        public override void UpdateSettings()
        {
            base.UpdateSettings();

            this.CheckTimeZone();
        }

        /// <summary>
        /// The first call, or a call made while the stored zone is empty, only records the ladder's
        /// zone. On later calls, a zone that differs from the recorded one triggers one refresh of
        /// the volume analysis columns and is then recorded. A null ladder makes this a no-op.
        /// </summary>
        private void CheckTimeZone()
        {
            if (this.ladder == null)
                return;

            if (this.previousTimeZone == null || this.previousTimeZone.IsEmpty)
                this.previousTimeZone = this.ladder.CurrentTimeZone;

            if (this.previousTimeZone != this.ladder.CurrentTimeZone)
            {
                var tz = this.previousTimeZone;
                this.ladder.RequestRefreshVolumeAnalysisColumns();
                this.previousTimeZone = this.ladder.CurrentTimeZone;
            }

        }

        /// <summary>
        /// Opens a 125 by 25 edit box centered horizontally on the ladder and 20 pixels below its
        /// vertical center, converted to screen coordinates. Example: a 400 by 600 ladder gives x =
        /// (int)(200 - 62.5) = 137 and y = (int)(300 - 12.5 + 20) = 307. CurrentSymbol is
        /// dereferenced, so a symbol must be selected.
        /// </summary>
        private void ShowEditQuantityWindow()
        {
            var width = 125;
            var height = 25;
            var x = (int)((this.ScalperControlBase.Bounds.Width / 2d) - (width / 2d));
            var y = (int)((this.ScalperControlBase.Bounds.Height / 2d) - (height / 2d) + 20d);

            var position = this.ScalperControlBase.PointToScreen(x, y);

            bool isLots = Application.Instance.NeedDisplayQuantityInLots(this.CurrentSymbol.SymbolType);

            // In lots mode the multiplier is 1 and the step is LotStep. Otherwise the shown value,
            // minimum and maximum are scaled by LotSize and the step is NotionalValueStep.
            // Example: LotSize 100 and OeQuantity 2 show 200, and entering 300 sets OeQuantity
            // back to 3.
            var multiplier = isLots ? decimal.One : (decimal)this.CurrentSymbol.LotSize;
            var step = (double)(isLots ? this.CurrentSymbol.LotStep : this.CurrentSymbol.NotionalValueStep);

            var qntSi = new SettingItemDouble("qnt", (double)(this.OeQuantity * (double)multiplier))
            {
                Minimum = (double)(this.CurrentSymbol.MinLot * (double)multiplier),
                Maximum = (double)(this.CurrentSymbol.MaxLot * (double)multiplier),
                Increment = step,
                DecimalPlaces = CoreMath.GetValuePrecision((decimal)step),
                UseTradingNumeric = true
            };

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "EditPlugin",
                Parameters = new PluginParameters()
                    .Add("PARAMETER", qntSi)
                    .Add("POSITION", position)
                    .Add("SIZE", new Size(width, height))
                    .Add("CloseWindowBySecondClick", false)
                    .Add("CALLBACK", (Action<object>)((object responce) =>
                    {
                        // Only a double response is applied, and it is divided by the same
                        // multiplier used for display. Any other response leaves the quantity as
                        // it was.
                        if (responce is double val)
                        {
                            this.OeQuantity = (double)((decimal)val / multiplier);
                        }
                    })),
                CommandCallback = (plugin) =>
                {
                    ((DOMControl)this.ScalperControlBase).InEditQuantityMode = true;
                    // The ladder stays in edit-quantity mode until the edit window's visibility
                    // changes. That handler then clears the mode and unsubscribes itself, so each
                    // opened window clears the mode once.
                    plugin.Window.VisibleChangedNative += this.EditQuantityWindow_VisibleChangedNative;
                }
            });
        }

        /// <summary>
        /// Any visibility change of the edit window, not only hiding it, ends edit-quantity mode.
        /// </summary>
        private void EditQuantityWindow_VisibleChangedNative(INativeWindow obj)
        {
            ((DOMControl)this.ScalperControlBase).InEditQuantityMode = false;
            obj.VisibleChangedNative -= this.EditQuantityWindow_VisibleChangedNative;
        }

        public override void OnKeyUp(NativeKeyEventArgs ev)
        {
            //if key up event has been triggered by the key pressing which object was used in shortcut, reduce only mode disable
            if (this.reduceOnlyHotkeyInfo != null)
            {
                // The test uses OR: equal modifiers alone, or an equal key alone, is enough to end
                // reduce-only mode. The recorded hotkey is kept after a match, so later key-ups
                // are still compared with it.
                if (this.reduceOnlyHotkeyInfo.Modifiers == ev.Modifiers ||
                    this.reduceOnlyHotkeyInfo.Key == ev.Key)
                {
                    this.ladder.ReduceOnlyMode = false;
                }
            }

            // Only Left Alt is checked, so releasing Right Alt leaves mark-price mode on. The base
            // handler runs after these checks.
            if (ev.Key == NativeKey.LeftAlt)
            {
                this.ladder.MarkPriceMode = false;
            }

            base.OnKeyUp(ev);
        }

        /// <summary>
        /// Holding Left Alt turns mark-price mode on; OnKeyUp and OnFocusChanged turn it off again.
        /// </summary>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            if (ev.Key == NativeKey.LeftAlt)
            {
                this.ladder.MarkPriceMode = true;
            }

            base.OnKeyDown(ev);
        }

        /// <summary>
        /// When the window loses focus, both held-key modes are cleared, because the key-up that
        /// would clear them may be delivered to another window.
        /// </summary>
        protected override void OnFocusChanged()
        {
            if (!this.Window.FocusedNative && this.ladder.ReduceOnlyMode)
                this.ladder.ReduceOnlyMode = false;

            if (!this.Window.FocusedNative && this.ladder.MarkPriceMode)
                this.ladder.MarkPriceMode = false;

            base.OnFocusChanged();
        }

        #region ILadderHotKeyHandler interface impplementation

        /// <summary>
        /// Recenters the ladder; with no ladder, nothing happens.
        /// </summary>
        void ILadderHotKeyHandler.CenterDOM() => this.ladder?.ResetScale();

        /// <summary>
        /// Runs the quantity editor on the window's thread, and does nothing when there is no
        /// window.
        /// </summary>
        void ILadderHotKeyHandler.SetOrderSize() => this.Window?.Invoke(this.ShowEditQuantityWindow);

        /// <summary>
        /// Any exception thrown while invoking the predefined quantity button is logged and not
        /// passed back to the hotkey caller.
        /// </summary>
        void ILadderHotKeyHandler.SetPredefinedQnt(int buttonIndex)
        {
            try
            {
                this.InvokePredefinedQtyButton(buttonIndex);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

        }

        /// <summary>
        /// The three reset hotkeys act on the ladder with fixed types: MaxRecentAskBidCumulative
        /// for recent trade sizes, and the Size data type for both liquidity resets.
        /// </summary>
        public void ResetRecentBidAskCumulativeTradeSize() => ladder?.ResetRecentCumulativeSizeColumns(RecentCumulativeLevelType.MaxRecentAskBidCumulative);

        public void ResetLiquidityChanges() => ladder?.ResetLiquidityChanges(ScalperLiquidityChangesDataType.Size);

        public void ResetLiquidityNumberOfChanges() => ladder?.ResetLiquidityNumberOfChanges(ScalperLiquidityChangesDataType.Size);

        void ILadderHotKeyHandler.ShowHideOE() => this.ShowOe = !this.ShowOe;

        /// <summary>
        /// Records the triggering hotkey so OnKeyUp can end reduce-only mode when that hotkey's key
        /// or modifiers are released.
        /// </summary>
        void ILadderHotKeyHandler.ToggleReduceOnlyMode(HotkeyInformation hotkeyInformation)
        {
            this.reduceOnlyHotkeyInfo = hotkeyInformation;
            this.ladder.ReduceOnlyMode = !this.ladder.ReduceOnlyMode;
        }

        /// <summary>
        /// A two-state toggle keyed on HasSavedState. The first press records which of seven parts
        /// are visible (order entry, total bar, Level1 panel, toolbar, table header, position bar,
        /// day map) and hides them all. The second press turns back on only the parts recorded as
        /// visible, then clears the saved state. A restore turns nothing off, so a part the user
        /// showed in between stays shown.
        /// </summary>
        void ILadderHotKeyHandler.ToggleShowTableOnly()
        {
            if (this.ladderViewState.HasSavedState)
            {
                if (this.ladderViewState.ShowOE)
                    this.ShowOe = true;
                if (this.ladderViewState.ShowBottomTotalBar)
                    this.ladder.ShowTotalBar = true;
                if (this.ladderViewState.ShowLevel1ToolBar)
                    this.Level1PanelVisible = true;
                if (this.ladderViewState.ShowTableHeader)
                    this.ladder.ShowTableHeader = true;
                if (this.ladderViewState.ShowTopToolBar)
                    this.ShowToolbar = true;
                if (this.ladderViewState.ShowPositionBar)
                    this.ladder.ShowPositionBar = true;
                if (this.ladderViewState.DayMapVisible)
                    this.ladder.DayMapVisible = true;
                this.ladderViewState.Reset();
            }
            else
            {
                this.ladderViewState.Set(this.ShowOe,
                    this.ladder.ShowTotalBar,
                    this.Level1PanelVisible,
                    this.ShowToolbar,
                    this.ladder.ShowTableHeader,
                    this.ladder.ShowPositionBar,
                    this.ladder.DayMapVisible);
                this.ShowOe = false;
                this.ladder.ShowTotalBar = false;
                this.Level1PanelVisible = false;
                this.ladder.ShowTableHeader = false;
                this.ShowToolbar = false;
                this.ladder.ShowPositionBar = false;
                this.ladder.DayMapVisible = false;
            }
        }

        /// <summary>
        /// Unlike most hotkey handlers, these two call the ladder without a null check.
        /// </summary>
        void ILadderHotKeyHandler.ResetVolumeAnalysis() => ladder.ResetVolumeAnalysis();

        void ILadderHotKeyHandler.RestoreVolumeAnalysis() => ladder.RestoreVolumeAnalysis();

        #endregion

        /// <summary>
        /// Refresh and reload map to two separate ladder requests for the volume analysis columns;
        /// CheckTimeZone uses the refresh request too.
        /// </summary>
        public void RefreshHistory()
        {
            ladder.RequestRefreshVolumeAnalysisColumns();
        }

        public void ReloadHistory()
        {
            ladder.RequestReloadhVolumeAnalysisColumns();
        }

        /// <summary>
        /// Resets the ladder's scale and then redraws its buffer; both calls are skipped when there
        /// is no control.
        /// </summary>
        public void Autocenter()
        {
            ScalperControlBase?.ResetScale();
            ScalperControlBase?.RedrawBuffer();
        }

        /// <summary>
        /// Asks the ladder to fit every column's width; with no ladder, nothing happens.
        /// </summary>
        public void FitAllColumnsWidth()
        {
            ladder?.FitAllColumnsWidth();
        }
    }
}
