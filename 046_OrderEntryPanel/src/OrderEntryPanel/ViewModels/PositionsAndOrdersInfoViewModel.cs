/*
 * Builds and refreshes the text and colors of a position-and-order summary for one symbol on one
 * account, and exposes its options as platform settings. UpdateValues reads the platform's
 * positions and orders, filters them by Symbol and Account, and writes formatted strings and
 * colors into bindable properties that a view shows. The Settings getter builds a setting list
 * from the current state, and the setter reads those same keys back, changing which values
 * UpdateValues computes and how they are colored. InitializeColors loads colors from the selected
 * theme, both at construction and on each theme change.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace OrderEntryPanel.ViewModels
{
    /// <summary>
    /// Most state sits in bindable properties whose setters go through SetValue from
    /// BindableEntity; the string in each Bindable attribute is the name under which that property
    /// is bound.
    /// </summary>
    public class PositionsAndOrdersInfoViewModel : BindableEntity, ICustomizable, IThemeChanged
    {
        /// <summary>
        /// Master switch; in the settings list every other item depends on it for enablement or
        /// visibility.
        /// </summary>
        [Bindable("visible")]
        public bool Visible
        {
            get => visible;
            set => SetValue(ref visible, value);
        }
        private bool visible;

        [Bindable("showPositions")]
        public bool ShowPositionInfo
        {
            get => showPositions;
            set => SetValue(ref showPositions, value);
        }
        private bool showPositions;

        [Bindable("pnlVisible")]
        public bool ShowPnl
        {
            get => showPnl;
            set => SetValue(ref showPnl, value);
        }
        private bool showPnl;

        [Bindable("showOrders")]
        public bool ShowOrders
        {
            get => showOrder;
            set => SetValue(ref showOrder, value);
        }
        private bool showOrder;

        [Bindable("font")]
        public Font Font
        {
            get => font;
            set => SetValue(ref font, value);
        }
        private Font font;

        [Bindable("alignment")]
        public NativeAlignment Alignment
        {
            get => alignment;
            set => SetValue(ref alignment, value);
        }
        private NativeAlignment alignment;

        /// <summary>
        /// Both must be set before UpdateValues shows real data; while either is null it writes
        /// only placeholders.
        /// </summary>
        public Account Account;
        public Symbol Symbol;

        /// <summary>
        /// PositionInfoColor and PnlColor are rewritten by every UpdateValues call, so a value set
        /// here directly lasts only until the next refresh.
        /// </summary>
        [Bindable("positionColor")]
        public Color PositionInfoColor
        {
            get => positionInfoColor;
            set => SetValue(ref positionInfoColor, value);
        }
        private Color positionInfoColor;

        [Bindable("buyOrderColor")]
        public Color BuyOrderColor
        {
            get => buyOrderColor;
            set => SetValue(ref buyOrderColor, value);
        }
        private Color buyOrderColor;

        [Bindable("sellOrderCollor")]
        public Color SellOrderColor
        {
            get => sellOrderColor;
            set => SetValue(ref sellOrderColor, value);
        }
        private Color sellOrderColor;

        [Bindable("backgroundColor")]
        public Color BackgroundColor
        {
            get => backgroundColor;
            set => SetValue(ref backgroundColor, value);
        }
        private Color backgroundColor;

        [Bindable("pnlColor")]
        public Color PnlColor
        {
            get => pnlColor;
            set => SetValue(ref pnlColor, value);
        }
        private Color pnlColor;

        /// <summary>
        /// These four strings are outputs of UpdateValues and are replaced whole on each call.
        /// </summary>
        [Bindable("positionInfo")]
        public string PositionInfo
        {
            get => positionInfo; set => SetValue(ref positionInfo, value);
        }
        private string positionInfo;

        [Bindable("pnlValue")]
        public string Pnl
        {
            get => pnl; set => SetValue(ref pnl, value);
        }
        private string pnl;

        [Bindable("buyOrderQuantity")]
        public string BuyOrderQuantity
        {
            get => buyOrderQuantity;
            set => SetValue(ref buyOrderQuantity, value);
        }
        private string buyOrderQuantity;

        [Bindable("sellOrderQuantity")]
        public string SellOrderQuantity
        {
            get => sellOrderQuantity;
            set => SetValue(ref sellOrderQuantity, value);
        }
        private string sellOrderQuantity;

        /// <summary>
        /// When true, UpdateValues appends the unit from GetPnlUnit after the PnL number.
        /// </summary>
        public bool ShowUnit { get; set; }

        /// <summary>
        /// Private selections made through Settings; positionInfoType picks the text format and
        /// pnlType picks both the PnL value and its unit.
        /// </summary>
        private PositionInfoType positionInfoType;
        private ChartTradingToolsRendererPnlType pnlType;

        /// <summary>
        /// Default options are set first and InitializeColors runs last, so defaultTextColor and
        /// the side colors hold theme values before the first UpdateValues.
        /// </summary>
        public PositionsAndOrdersInfoViewModel()
        {
            Visible = true;
            ShowUnit = true;
            ShowPnl = true;
            ShowPositionInfo = true;
            ShowOrders = true;

            positionInfoType = PositionInfoType.QuantityAndPrice;
            pnlType = ChartTradingToolsRendererPnlType.Netted;

            Alignment = NativeAlignment.Center;
            Font = new Font("Tahoma", 11.0F, FontStyle.Regular);
            InitializeColors();
        }

        /// <summary>
        /// A refresh entry point that simply recomputes every displayed value.
        /// </summary>
        public void OnTimerTick()
        {
            UpdateValues();
        }

        /// <summary>
        /// Computes all outputs into locals first and assigns the bindable properties only at the
        /// end, so each property is set exactly once per call, whichever branches ran.
        /// </summary>
        public void UpdateValues()
        {
            // Placeholders kept when Symbol or Account is null or when no matching position or
            // order exists.
            string positionInfoString = "--- ---";
            string pnlString = "---";
            Color newPositionColor = defaultTextColor;
            Color newPnlColor = defaultTextColor;
            string buyOrderQuantityString = "0";
            string sellOrderQuantityString = "0";

            if (Symbol != null && Account != null)
            {
                // One lots-or-units decision shared by all quantity formatting below, so position
                // and order quantities use the same convention.
                var needDisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(Symbol.SymbolType);

                // Keeps every position whose symbol matches through IsSameAs and whose account is
                // the same object; ToList avoids enumerating the platform collection again for
                // each Sum below.
                var symbolPositions = Core.Instance.Positions.Where(p => Symbol.IsSameAs(p.Symbol) && p.Account == Account).ToList();
                if (symbolPositions.Count > 0)
                {
                    // Quantity-weighted mean of open prices over all matched positions, whatever
                    // their side: 2 at 100 and 3 at 110 give (200 + 330) / 5 = 106.
                    double avgPrice = symbolPositions.Sum(p => p.OpenPrice * p.Quantity) / symbolPositions.Sum(p => p.Quantity);
                    // Net signed quantity, buys minus sells: a buy of 5 and a sell of 2 give 3, a
                    // sell of 4 alone gives -4.
                    double posQuantity = symbolPositions.Where(p => p.Side == Side.Buy).Sum(p => p.Quantity) - symbolPositions.Where(p => p.Side == Side.Sell).Sum(p => p.Quantity);

                    // PositionInfoType.None has no arm here, so it falls to the default and shows
                    // the same placeholder as having no position.
                    positionInfoString = positionInfoType switch
                    {
                        PositionInfoType.Price => Symbol.FormatPrice(avgPrice),
                        PositionInfoType.Quantity => Symbol.FormatQuantity(posQuantity, needDisplayQuantityInLots),
                        PositionInfoType.QuantityAndPrice => Symbol.FormatQuantity(posQuantity, needDisplayQuantityInLots) + "@" + Symbol.FormatPrice(avgPrice),
                        _ => "--- ---"
                    };

                    // Only a strictly positive net quantity takes the buy color; zero or negative
                    // net takes the sell color.
                    newPositionColor = posQuantity > 0 ? buyPositionColor : sellPositionColor;

                    // ShowPnl is false only after Settings selected the None PnL type, and then
                    // the PnL text stays the placeholder.
                    if (ShowPnl)
                    {
                        // Sums the per-position value for the current pnlType; under IEEE
                        // arithmetic a single NaN from GetPnlValue makes the whole total NaN.
                        var pnl = symbolPositions.Select(p => GetPnlValue(p)).Sum();

                        // When ShowUnit is on the unit follows a single space; if the symbol has
                        // no quoting currency the unit is null and only the space is appended.
                        pnlString = pnl.Format(2) + (ShowUnit ? " " + GetPnlUnit() : string.Empty);
                        // Strictly positive totals take the profit color; zero, negative and NaN
                        // totals take the loss color.
                        newPnlColor = pnl > 0 ? profitPnlColor : lossPnlColor;
                    }
                }

                // When ShowOrders is false both order quantities keep their "0" text instead of
                // being computed.
                if (ShowOrders)
                {
                    // Same symbol-and-account filter as for positions, applied to the platform's
                    // orders.
                    var symbolOrders = Core.Instance.Orders.Where(p => Symbol.IsSameAs(p.Symbol) && p.Account == Account).ToList();
                    if (symbolOrders.Count > 0)
                    {
                        // Each side's TotalQuantity values are added up, so two buy orders of 1
                        // and 2 show a buy quantity of 3; a side with no orders sums to 0.
                        var buyOrderQty = symbolOrders.Where(o => o.Side == Side.Buy).Sum(o => o.TotalQuantity);
                        var sellOrderQty = symbolOrders.Where(o => o.Side == Side.Sell).Sum(o => o.TotalQuantity);

                        buyOrderQuantityString = Symbol.FormatQuantity(buyOrderQty, needDisplayQuantityInLots);
                        sellOrderQuantityString = Symbol.FormatQuantity(sellOrderQty, needDisplayQuantityInLots);
                    }
                }
            }

            // Assigned even when unchanged, so every bound value is refreshed each call.
            this.PositionInfo = positionInfoString;
            this.PositionInfoColor = newPositionColor;
            this.Pnl = pnlString;
            this.PnlColor = newPnlColor;
            this.BuyOrderQuantity = buyOrderQuantityString;
            this.SellOrderQuantity = sellOrderQuantityString;
        }

        /// <summary>
        /// Maps one position to the number chosen by pnlType; the first arm falls back from net to
        /// gross PnL, while the other currency and percent arms return NaN when their PnL object is
        /// null.
        /// </summary>
        private double GetPnlValue(Position position)
        {
            // The by-quantity arms scale the per-position figure by Quantity: 4 ticks on a
            // quantity of 3 give 12.
            return pnlType switch
            {
                ChartTradingToolsRendererPnlType.Netted => position.NetPnL?.Value ?? position.GrossPnL?.Value ?? double.NaN,
                ChartTradingToolsRendererPnlType.NettedValue => position.NetPnL?.Value ?? double.NaN,
                ChartTradingToolsRendererPnlType.NettedPercent => position.NetPnL?.ValuePercent ?? double.NaN,
                ChartTradingToolsRendererPnlType.Gross => position.GrossPnL?.Value ?? double.NaN,
                ChartTradingToolsRendererPnlType.GrossPercent => position.GrossPnL?.ValuePercent ?? double.NaN,
                ChartTradingToolsRendererPnlType.Ticks => position.GrossPnLTicks,
                ChartTradingToolsRendererPnlType.TicksByQuantity => position.GrossPnLTicks * position.Quantity,
                ChartTradingToolsRendererPnlType.Points => position.Symbol.CalculatePoints(position.Side, position.CurrentPrice, position.OpenPrice),
                ChartTradingToolsRendererPnlType.PointsByQuantity => position.Symbol.CalculatePoints(position.Side, position.CurrentPrice, position.OpenPrice) * position.Quantity,
                _ => double.NaN
            };
        }

        /// <summary>
        /// Supplies the unit text paired with each pnlType in GetPnlValue; currency-based types
        /// take the symbol's quoting currency name, and None or an unknown type gives an empty
        /// string.
        /// </summary>
        private string GetPnlUnit()
        {
            return pnlType switch
            {
                ChartTradingToolsRendererPnlType.Netted => Symbol.QuotingCurrency?.Name,
                ChartTradingToolsRendererPnlType.NettedValue => Symbol.QuotingCurrency?.Name,
                ChartTradingToolsRendererPnlType.NettedPercent => " %",
                ChartTradingToolsRendererPnlType.Gross => Symbol.QuotingCurrency?.Name,
                ChartTradingToolsRendererPnlType.GrossPercent => " %",
                ChartTradingToolsRendererPnlType.Ticks => "Ticks",
                ChartTradingToolsRendererPnlType.TicksByQuantity => "Ticks (Qty)",
                ChartTradingToolsRendererPnlType.Points => "Points",
                ChartTradingToolsRendererPnlType.PointsByQuantity => "Points (Qty)",
                _ => string.Empty
            };
        }

        #region Colors

        /// <summary>
        /// Reloading theme colors here also overwrites any position, PnL, order or background
        /// colors applied earlier through Settings.
        /// </summary>
        public void OnThemeChanged()
        {
            InitializeColors();
        }

        /// <summary>
        /// Buy, position and profit colors all come from the theme's buy color, and sell, position
        /// and loss colors from its sell color; the display text color comes from the theme's
        /// primary text color.
        /// </summary>
        private void InitializeColors()
        {
            BackgroundColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

            BuyOrderColor = Application.Instance.Themes.SelectedTheme.BuyColor;
            SellOrderColor = Application.Instance.Themes.SelectedTheme.SellColor;

            buyPositionColor = Application.Instance.Themes.SelectedTheme.BuyColor;
            sellPositionColor = Application.Instance.Themes.SelectedTheme.SellColor;

            profitPnlColor = Application.Instance.Themes.SelectedTheme.BuyColor;
            lossPnlColor = Application.Instance.Themes.SelectedTheme.SellColor;

            defaultTextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        }

        /// <summary>
        /// Kept as plain fields rather than bindable properties, because UpdateValues copies them
        /// into PositionInfoColor and PnlColor according to side and PnL sign.
        /// </summary>
        private Color buyPositionColor;
        private Color sellPositionColor;
        private Color profitPnlColor;
        private Color lossPnlColor;
        private Color defaultTextColor;

        #endregion

        #region Settings

        /// <summary>
        /// Rebuilt from current state on every read; the string keys used here must match the ones
        /// the setter looks up, or a saved value will not be applied.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                var list = new List<SettingItem>();

                // Groups all items under one separator, with item enablement tied to the Visible
                // setting.
                var orderGroup = new SettingItemSeparatorGroup(loc.@_("Positions and orders"), 1100) { ItemsEnabilitySettingName = nameof(Visible) };

                list.Add(new SettingItemBooleanSwitcher(nameof(Visible), Visible)
                {
                    Text = loc.@_("Show positions and orders"),
                    SeparatorGroup = orderGroup
                });

                // Shared by most items so that they are enabled only while Visible is true.
                var enabilityRelation = new SettingItemRelationEnability(nameof(Visible), new object[] { true });

                list.Add(new SettingItemFont(nameof(Font), Font)
                {
                    Text = loc.@_("Font"),
                    Relation = enabilityRelation,
                    SeparatorGroup = orderGroup
                });

                list.Add(new SettingItemAlignment(nameof(Alignment), Alignment)
                {
                    Text = loc.@_("Alignment"),
                    Relation = enabilityRelation,
                    SeparatorGroup = orderGroup
                });

                list.Add(new SettingItemColor(nameof(BackgroundColor), BackgroundColor)
                {
                    Text = loc.@_("Background"),
                    Relation = enabilityRelation,
                    SeparatorGroup = orderGroup
                });

                list.Add(new SettingItemBoolean(nameof(ShowUnit), ShowUnit)
                {
                    Text = loc.@_("Show unit"),
                    Relation = enabilityRelation,
                    SeparatorGroup = orderGroup
                });

                // Selector values are the enum's integer values, which the setter casts back to
                // PositionInfoType.
                var positionInfoTypeItems = new List<SelectItem>
                {
                    new(loc.@_("Quantity"), (int)PositionInfoType.Quantity),
                    new(loc.@_("Price"), (int)PositionInfoType.Price),
                    new(loc.@_("Quantity & Price"), (int)PositionInfoType.QuantityAndPrice),
                    new(loc.@_("None"), (int)PositionInfoType.None),
                };

                // The current selection is looked up by its integer value in the list of choices.
                list.Add(new SettingItemSelectorLocalized("PositionInfoType", positionInfoTypeItems.GetItemByValue((int)positionInfoType), positionInfoTypeItems)
                {
                    Text = loc.@_("Position info"),
                    Relation = enabilityRelation,
                    SeparatorGroup = orderGroup
                });

                // Shown only when Visible is true and a position info type other than None is
                // selected, both conditions required by the And setting.
                list.Add(new SettingItemPairColor("PositionColors", new PairColor(buyPositionColor, sellPositionColor, loc.@_("Buy"), loc.@_("Sell")))
                {
                    Text = loc.@_("Position colors"),
                    Relation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>> { { nameof(Visible), new object[] { true } }, { "PositionInfoType", new object[] { (int)PositionInfoType.Quantity, (int)PositionInfoType.Price, (int)PositionInfoType.QuantityAndPrice } } }) { MultipleRelationCondition = MultipleRelationCondition.And },
                    SeparatorGroup = orderGroup
                });

                // None is the only PnL type left out of the PnL colors visibility list below, so
                // choosing it hides those colors.
                var pnlTypes = new List<SelectItem>
                {
                    new(loc.@_(ChartTradingToolsRendererPnlType.Netted.GetDescription()), (int)ChartTradingToolsRendererPnlType.Netted),
                    new(loc.@_(ChartTradingToolsRendererPnlType.Gross.GetDescription()), (int)ChartTradingToolsRendererPnlType.Gross),
                    new(loc.@_(ChartTradingToolsRendererPnlType.GrossPercent.GetDescription()), (int)ChartTradingToolsRendererPnlType.GrossPercent),
                    new(loc.@_(ChartTradingToolsRendererPnlType.NettedValue.GetDescription()), (int)ChartTradingToolsRendererPnlType.NettedValue),
                    new(loc.@_(ChartTradingToolsRendererPnlType.NettedPercent.GetDescription()), (int)ChartTradingToolsRendererPnlType.NettedPercent),
                    new(loc.@_(ChartTradingToolsRendererPnlType.Ticks.GetDescription()), (int)ChartTradingToolsRendererPnlType.Ticks),
                    new(loc.@_(ChartTradingToolsRendererPnlType.TicksByQuantity.GetDescription()), (int)ChartTradingToolsRendererPnlType.TicksByQuantity),
                    new(loc.@_(ChartTradingToolsRendererPnlType.Points.GetDescription()), (int)ChartTradingToolsRendererPnlType.Points),
                    new(loc.@_(ChartTradingToolsRendererPnlType.PointsByQuantity.GetDescription()), (int)ChartTradingToolsRendererPnlType.PointsByQuantity),
                    new(loc.@_(ChartTradingToolsRendererPnlType.None.GetDescription()), (int)ChartTradingToolsRendererPnlType.None),
                };

                // The chosen value also drives ShowPnl in the setter.
                list.Add(new SettingItemSelectorLocalized("PnLType", pnlTypes.GetItemByValue((int)pnlType), pnlTypes)
                {
                    Text = loc.@_("PnL type"),
                    Relation = enabilityRelation,
                    SeparatorGroup = orderGroup
                });

                // Color1 is used for profit and Color2 for loss, matching how the setter unpacks
                // this pair.
                list.Add(new SettingItemPairColor("PnLColors", new PairColor(profitPnlColor, lossPnlColor, loc.@_("Profit"), loc.@_("Losss")))
                {
                    Text = loc.@_("PnL colors"),
                    Relation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>> { { nameof(Visible), new object[] { true } }, { "PnLType", new object[] { (int)ChartTradingToolsRendererPnlType.Netted, (int)ChartTradingToolsRendererPnlType.Gross, (int)ChartTradingToolsRendererPnlType.GrossPercent, (int)ChartTradingToolsRendererPnlType.NettedValue, (int)ChartTradingToolsRendererPnlType.NettedPercent, (int)ChartTradingToolsRendererPnlType.Ticks, (int)ChartTradingToolsRendererPnlType.TicksByQuantity, (int)ChartTradingToolsRendererPnlType.Points, (int)ChartTradingToolsRendererPnlType.PointsByQuantity } } }) { MultipleRelationCondition = MultipleRelationCondition.And },
                    SeparatorGroup = orderGroup
                });

                list.Add(new SettingItemBoolean(nameof(ShowOrders), ShowOrders)
                {
                    Text = loc.@_("Show orders"),
                    Relation = enabilityRelation,
                    SeparatorGroup = orderGroup
                });

                // Shown only while both Visible and ShowOrders are true.
                list.Add(new SettingItemPairColor("OrderColors", new PairColor(BuyOrderColor, SellOrderColor, loc.@_("Buy"), loc.@_("Sell")))
                {
                    Text = loc.@_("Order colors"),
                    Relation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>> { { nameof(Visible), new object[] { true } }, { nameof(ShowOrders), new object[] { true } } }) { MultipleRelationCondition = MultipleRelationCondition.And },
                    SeparatorGroup = orderGroup
                });

                return list;
            }
            // Applies only the keys present in the incoming list; any missing key leaves its
            // current value as it is.
            set
            {
                // The holder gives lookup by setting name over the incoming items.
                var holder = new SettingsHolder(value);

                if (holder.TryGetValue(nameof(Visible), out var visibleSetting))
                {
                    Visible = (bool)visibleSetting.Value;
                }

                if (holder.TryGetValue(nameof(Font), out var fontSetting))
                {
                    Font = fontSetting.GetValue<Font>();
                }

                if (holder.TryGetValue(nameof(Alignment), out var alignmentSetting))
                {
                    Alignment = (NativeAlignment)alignmentSetting.Value;
                }

                if (holder.TryGetValue(nameof(BackgroundColor), out var backgroundColorSetting))
                {
                    BackgroundColor = (Color)backgroundColorSetting.Value;
                }

                if (holder.TryGetValue(nameof(ShowUnit), out var showUnitSetting))
                {
                    ShowUnit = (bool)showUnitSetting.Value;
                }

                // The selector's value arrives as a SelectItem whose Value holds the enum integer;
                // the None type also turns ShowPnl off, which UpdateValues checks.
                if (holder.TryGetValue("PnLType", out var pnlTypeSetting))
                {
                    pnlType = (ChartTradingToolsRendererPnlType)((SelectItem)pnlTypeSetting.Value).Value;
                    ShowPnl = pnlType != ChartTradingToolsRendererPnlType.None;
                }

                // Selecting None also sets ShowPositionInfo to false, and UpdateValues then shows
                // the placeholder through its default switch arm.
                if (holder.TryGetValue("PositionInfoType", out var positionInfoTypeSetting))
                {
                    positionInfoType = (PositionInfoType)((SelectItem)positionInfoTypeSetting.Value).Value;
                    ShowPositionInfo = positionInfoType != PositionInfoType.None;
                }

                // These colors reach the display only on the next UpdateValues, because they are
                // fields copied into PositionInfoColor there.
                if (holder.TryGetValue("PositionColors", out var positionColorsSetting))
                {
                    var color = positionColorsSetting.GetValue<PairColor>();
                    buyPositionColor = color.Color1;
                    sellPositionColor = color.Color2;
                }

                if (holder.TryGetValue("PnLColors", out var pnlColorsSetting))
                {
                    var color = pnlColorsSetting.GetValue<PairColor>();
                    profitPnlColor = color.Color1;
                    lossPnlColor = color.Color2;
                }

                if (holder.TryGetValue(nameof(ShowOrders), out var showOrdersSetting))
                {
                    ShowOrders = (bool)showOrdersSetting.Value;
                }

                if (holder.TryGetValue("OrderColors", out var orderColorsSetting))
                {
                    var color = orderColorsSetting.GetValue<PairColor>();
                    BuyOrderColor = color.Color1;
                    SellOrderColor = color.Color2;
                }
            }
        }

        /// <summary>
        /// Its integer values are the ones stored in the PositionInfoType selector, so changing
        /// them alters how saved choices map back.
        /// </summary>
        private enum PositionInfoType
        {
            Price = 0,
            Quantity = 1,
            QuantityAndPrice = 2,
            None = 3
        }

        #endregion
    }
}
