/*
 * Holds the colors, brushes and pens a chart trading-tools renderer uses to draw P&L plates,
 * price-scale markers and price lines, each with a profit and a loss variant. The constructor
 * creates every plate ColorResource and then ApplyThemeColors seeds all colors from the selected
 * theme; OnThemeChanged repeats that seeding. Setting a marker color rebuilds its SolidBrush, and
 * setting a price-line color, style or width rebuilds the matching Pen through Utils.ProcessPen,
 * so callers read ready-made brushes and pens. The Settings getter extends the base list with P&L
 * type, coloring-scheme and profit/loss pair-color items whose visibility depends on the chosen
 * scheme, and the setter reads those same items back before handing the list to the base.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Plugins;

namespace ChartTradingToolsStyles
{
    /// <summary>
    /// Style of P&L plate
    /// </summary>
    class PnlPlateStyle :
        TradingToolBaseStyle
    {

        #region Properties

        /// <summary>
        /// The Settings getter reads this to preselect the scheme selector, and the setter writes
        /// it back; in the settings UI the selected value decides whether the base single-color
        /// items or the profit/loss pair items are shown.
        /// </summary>
        private ColoringScheme coloringScheme;
        /// <summary>
        /// Determines which coloring scheme the Chart Trading Tools renderer will use to display buy and sell sides in its plates
        /// </summary>
        public ColoringScheme ColoringScheme
        {
            get
            {
                return this.coloringScheme;
            }
            set
            {
                this.coloringScheme = value;
            }
        }

        /// <summary>
        /// Defaults to Currency in the constructor. The Settings setter casts the selected item's
        /// integer straight back to this enum, so the SelectItem values built in the getter must
        /// stay the enum's integer values.
        /// </summary>
        private ChartTradingToolsRendererPnlType pnlType;
        /// <summary>
        /// Type of P&L value to display.
        /// </summary>
        public ChartTradingToolsRendererPnlType PnLType
        {
            get
            {
                return this.pnlType;
            }
            set
            {
                this.pnlType = value;
            }
        }

        public override string LocalizedVisibleSettingText
        {
            get
            {
                // Localized through loc._ with fixed g.qf arguments and reads no state of this
                // style, so the text never depends on its settings.
                return loc._(g.qf.낤냋(), null, g.qf.낙냖());
            }
        }

        /// <summary>
        /// Each plate ColorResource is created once in the constructor and not replaced afterwards,
        /// because its setter is private and only the constructor calls it. Theme changes and
        /// settings only change its Color, so a reference taken earlier keeps showing the current
        /// value.
        /// </summary>
        private ColorResource profitPlateStyle;
        /// <summary>
        /// Style of profit plate
        /// </summary>
        internal ColorResource ProfitPlateStyle
        {
            get
            {
                return this.profitPlateStyle;
            }
            private set
            {
                this.profitPlateStyle = value;
            }
        }

        private ColorResource lossPlateStyle;
        /// <summary>
        /// Style of loss plate
        /// </summary>
        internal ColorResource LossPlateStyle
        {
            get
            {
                return this.lossPlateStyle;
            }
            private set
            {
                this.lossPlateStyle = value;
            }
        }

        /// <summary>
        /// Background of a hovered profit plate; the theme gives it BuyHoverColor, and the
        /// Profitability pair item in settings can override it.
        /// </summary>
        private ColorResource profitPlateHoverStyle;
        internal ColorResource ProfitPlateHoverStyle
        {
            get
            {
                return this.profitPlateHoverStyle;
            }
            private set
            {
                this.profitPlateHoverStyle = value;
            }
        }

        private ColorResource lossPlateHoverStyle;
        internal ColorResource LossPlateHoverStyle
        {
            get
            {
                return this.lossPlateHoverStyle;
            }
            private set
            {
                this.lossPlateHoverStyle = value;
            }
        }


        /// <summary>
        /// Both plate text colors start from the theme's SecondaryBackColor, so profit and loss
        /// text share one color until a pair item in settings gives them different ones.
        /// </summary>
        private ColorResource profitPlateTextStyle;
        internal ColorResource ProfitPlateTextStyle
        {
            get
            {
                return this.profitPlateTextStyle;
            }
            private set
            {
                this.profitPlateTextStyle = value;
            }
        }

        private ColorResource lossPlateTextStyle;
        internal ColorResource LossPlateTextStyle
        {
            get
            {
                return this.lossPlateTextStyle;
            }
            private set
            {
                this.lossPlateTextStyle = value;
            }
        }

        private ColorResource profitPlateTextHoverStyle;
        internal ColorResource ProfitPlateTextHoverStyle
        {
            get
            {
                return this.profitPlateTextHoverStyle;
            }
            private set
            {
                this.profitPlateTextHoverStyle = value;
            }
        }

        private ColorResource lossPlateTextHoverStyle;
        internal ColorResource LossPlateTextHoverStyle
        {
            get
            {
                return this.lossPlateTextHoverStyle;
            }
            private set
            {
                this.lossPlateTextHoverStyle = value;
            }
        }

        /// <summary>
        /// Setting the color also builds a fresh SolidBrush from it. Unlike the price-line colors
        /// there is no equality check, so every assignment builds a new brush, including each theme
        /// change and each settings apply.
        /// </summary>
        private Color profitPriceScaleMarkerColor;
        /// <summary>
        /// Profit price scale marker color
        /// </summary>
        internal Color ProfitPriceScaleMarkerColor
        {
            get
            {
                return this.profitPriceScaleMarkerColor;
            }
            set
            {
                this.profitPriceScaleMarkerColor = value;
                this.ProfitPriceScaleMarkerBrush = new SolidBrush(value);
            }
        }

        /// <summary>
        /// Only set through ProfitPriceScaleMarkerColor, so it stays in step with that color; it is
        /// null until the constructor's ApplyThemeColors runs.
        /// </summary>
        private SolidBrush profitPriceScaleMarkerBrush;
        /// <summary>
        /// Profit price scale marker brush
        /// </summary>
        internal SolidBrush ProfitPriceScaleMarkerBrush
        {
            get
            {
                return this.profitPriceScaleMarkerBrush;
            }
            private set
            {
                this.profitPriceScaleMarkerBrush = value;
            }
        }

        /// <summary>
        /// Same brush rule as the profit marker color: every set creates a new
        /// LossPriceScaleMarkerBrush.
        /// </summary>
        private Color lossPriceScaleMarkerColor;
        /// <summary>
        /// Loss price scale marker color
        /// </summary>
        internal Color LossPriceScaleMarkerColor
        {
            get
            {
                return this.lossPriceScaleMarkerColor;
            }
            set
            {
                this.lossPriceScaleMarkerColor = value;
                this.LossPriceScaleMarkerBrush = new SolidBrush(value);
            }
        }

        private SolidBrush lossPriceScaleMarkerBrush;
        /// <summary>
        /// Loss price scale marker brush
        /// </summary>
        internal SolidBrush LossPriceScaleMarkerBrush
        {
            get
            {
                return this.lossPriceScaleMarkerBrush;
            }
            private set
            {
                this.lossPriceScaleMarkerBrush = value;
            }
        }

        /// <summary>
        /// Both marker font colors start as the theme's PrimaryTextColor; setting either one
        /// rebuilds its own font brush.
        /// </summary>
        private Color profitPriceScaleMarkerFontColor;
        /// <summary>
        /// Profit price scale marker font color
        /// </summary>
        internal Color ProfitPriceScaleMarkerFontColor
        {
            get
            {
                return this.profitPriceScaleMarkerFontColor;
            }
            set
            {
                this.profitPriceScaleMarkerFontColor = value;
                this.ProfitPriceScaleMarkerFontBrush = new SolidBrush(value);
            }
        }

        private SolidBrush profitPriceScaleMarkerFontBrush;
        /// <summary>
        /// Profit price scale marker font brush
        /// </summary>
        internal SolidBrush ProfitPriceScaleMarkerFontBrush
        {
            get
            {
                return this.profitPriceScaleMarkerFontBrush;
            }
            private set
            {
                this.profitPriceScaleMarkerFontBrush = value;
            }
        }

        private Color lossPriceScaleMarkerFontColor;
        /// <summary>
        /// Loss price scale marker font color
        /// </summary>
        internal Color LossPriceScaleMarkerFontColor
        {
            get
            {
                return this.lossPriceScaleMarkerFontColor;
            }
            set
            {
                this.lossPriceScaleMarkerFontColor = value;
                this.LossPriceScaleMarkerFontBrush = new SolidBrush(value);
            }
        }

        private SolidBrush lossPriceScaleMarkerFontBrush;
        /// <summary>
        /// Loss price scale marker font brush
        /// </summary>
        internal SolidBrush LossPriceScaleMarkerFontBrush
        {
            get
            {
                return this.lossPriceScaleMarkerFontBrush;
            }
            private set
            {
                this.lossPriceScaleMarkerFontBrush = value;
            }
        }

        /// <summary>
        /// The setter returns early only when a pen already exists and the color is unchanged.
        /// While the pen is still null, as on the first call from ApplyThemeColors, the pen is
        /// built even if the new color equals the field's default Color.Empty.
        /// </summary>
        private Color profitPriceLineColor;
        /// <summary>
        /// Color of price line
        /// </summary>
        internal Color ProfitPriceLineColor
        {
            get
            {
                return this.profitPriceLineColor;
            }
            set
            {
                if (this.ProfitPriceLinePen != null && this.ProfitPriceLineColor == value)
                    return;
                this.profitPriceLineColor = value;
                this.UpdateProfitPriceLinePen();
            }
        }

        /// <summary>
        /// Mirrors ProfitPriceLineColor for the loss side and rebuilds only the loss pen.
        /// </summary>
        private Color lossPriceLineColor;
        /// <summary>
        /// Color of price line
        /// </summary>
        internal Color LossPriceLineColor
        {
            get
            {
                return this.lossPriceLineColor;
            }
            set
            {
                if (this.LossPriceLinePen != null && this.LossPriceLineColor == value)
                    return;
                this.lossPriceLineColor = value;
                this.UpdateLossPriceLinePen();
            }
        }

        /// <summary>
        /// Style of price line
        /// </summary>
        internal override LineStyle PriceLineStyle
        {
            get
            {
                return base.PriceLineStyle;
            }
            set
            {
                // A style change affects both pens, so the early return needs both pens to exist
                // and the style to be unchanged. Otherwise the base value is stored first and both
                // pens are rebuilt; the pen helpers read PriceLineStyle back, so swapping these
                // steps would build pens with the old style.
                if (this.ProfitPriceLinePen != null && this.LossPriceLinePen != null && this.PriceLineStyle == value)
                    return;
                base.PriceLineStyle = value;
                this.UpdateProfitPriceLinePen();
                this.UpdateLossPriceLinePen();
            }
        }

        /// <summary>
        /// Width of price line
        /// </summary>
        internal override int PriceLineWidth
        {
            get
            {
                return base.PriceLineWidth;
            }
            set
            {
                // Same guard and order as PriceLineStyle: the width is stored in the base before
                // the rebuild, because both pen helpers read PriceLineWidth.
                if (this.ProfitPriceLinePen != null  && this.LossPriceLinePen != null && this.PriceLineWidth == value)
                    return;
                base.PriceLineWidth = value;
                this.UpdateProfitPriceLinePen();
                this.UpdateLossPriceLinePen();
            }
        }

        /// <summary>
        /// Rebuilt only by UpdateProfitPriceLinePen, which runs when the profit color, the style or
        /// the width changes, or on any set while the pen is still null.
        /// </summary>
        private Pen profitPriceLinePen;
        /// <summary>
        /// Pen used to draw profit price line on a chart
        /// </summary>
        internal Pen ProfitPriceLinePen
        {
            get
            {
                return this.profitPriceLinePen;
            }
            private set
            {
                this.profitPriceLinePen = value;
            }
        }

        private Pen lossPriceLinePen;
        /// <summary>
        /// Pen used to draw loss price line on a chart
        /// </summary>
        internal Pen LossPriceLinePen
        {
            get
            {
                return this.lossPriceLinePen;
            }
            private set
            {
                this.lossPriceLinePen = value;
            }
        }

        #endregion

        /// <summary>
        /// Passes the font provider and a g.qf value to the base and sets the defaults Currency and
        /// Side. It then creates all eight plate ColorResources before calling ApplyThemeColors,
        /// which writes their Color properties and would throw NullReferenceException if a resource
        /// were still null.
        /// </summary>
        public PnlPlateStyle(IChartTradingToolsFontsProvider fontProvider) :
            base(fontProvider, g.qf.낙냄())
        {
            this.PnLType = ChartTradingToolsRendererPnlType.Currency;
            this.ColoringScheme = ColoringScheme.Side;
            this.ProfitPlateStyle = new ColorResource();
            this.ProfitPlateHoverStyle = new ColorResource();
            this.LossPlateStyle = new ColorResource();
            this.LossPlateHoverStyle = new ColorResource();
            this.ProfitPlateTextStyle = new ColorResource();
            this.LossPlateTextStyle = new ColorResource();
            this.ProfitPlateTextHoverStyle = new ColorResource();
            this.LossPlateTextHoverStyle = new ColorResource();
            // Because brushes and pens are built by the color setters, this call also creates
            // every marker brush and both price-line pens.
            this.ApplyThemeColors();
        }

        #region Methods

        #region Settings

        public override IList<SettingItem> Settings
        {
            get
            {
                // Starts from base.Settings, appends items and rewires the Relation of several
                // base items, so the base list must already contain items under the
                // UniqueId-prefixed g.qf names looked up below.
                IList<SettingItem> settings = base.Settings;

                // Nine PnL type options, each with its localized enum description and its integer
                // value; GetItemByValue then picks the one matching PnLType as the start value.
                var pnlTypeSelectItems = new List<SelectItem>
                    {
                        new SelectItem(loc._(ChartTradingToolsRendererPnlType.Currency.GetDescription(), null, g.qf.낙냖()), (int)ChartTradingToolsRendererPnlType.Currency),
                        new SelectItem(loc._(ChartTradingToolsRendererPnlType.CurrencyGross.GetDescription(), null, g.qf.낙냖()), (int)ChartTradingToolsRendererPnlType.CurrencyGross),
                        new SelectItem(loc._(ChartTradingToolsRendererPnlType.CurrencyNet.GetDescription(), null, g.qf.낙냖()), (int)ChartTradingToolsRendererPnlType.CurrencyNet),
                        new SelectItem(loc._(ChartTradingToolsRendererPnlType.Ticks.GetDescription(), null, g.qf.낙냖()), (int)ChartTradingToolsRendererPnlType.Ticks),
                        new SelectItem(loc._(ChartTradingToolsRendererPnlType.TicksAndCurrency.GetDescription(), null, g.qf.낙냖()), (int)ChartTradingToolsRendererPnlType.TicksAndCurrency),
                        new SelectItem(loc._(ChartTradingToolsRendererPnlType.TicksAndCurrencyGross.GetDescription(), null, g.qf.낙냖()), (int)ChartTradingToolsRendererPnlType.TicksAndCurrencyGross),
                        new SelectItem(loc._(ChartTradingToolsRendererPnlType.TicksAndCurrencyNet.GetDescription(), null, g.qf.낙냖()), (int)ChartTradingToolsRendererPnlType.TicksAndCurrencyNet),
                        new SelectItem(loc._(ChartTradingToolsRendererPnlType.Points.GetDescription(), null, g.qf.낙냖()), (int)ChartTradingToolsRendererPnlType.Points),
                        new SelectItem(loc._(ChartTradingToolsRendererPnlType.None.GetDescription(), null, g.qf.낙냖()), (int)ChartTradingToolsRendererPnlType.None)
                    };

                // This item's name is the bare g.qf value without the UniqueId prefix, and the
                // setter looks it up under the same bare name.
                settings.Add(new SettingItemSelectorLocalized(g.qf.냯낿(),
                    pnlTypeSelectItems.GetItemByValue((int)this.PnLType), // start value
                    pnlTypeSelectItems, // values
                    15
                    )
                {
                    Text = loc._(g.qf.냯낒(), null, g.qf.낙냖()),
                    Relation = this.visibilityRelation,
                    SeparatorGroup = this.generalSeparatorGroup
                });


                // Both schemes are stored as their integer values, so the setter can cast the
                // selected value back to ColoringScheme.
                var coloringSchemes = new List<SelectItem> 
                {
                    new SelectItem(loc._(g.qf.낰냤(), null, g.qf.낙냖()), (int)ColoringScheme.Side),
                    new SelectItem(loc._(g.qf.낙냋(), null, g.qf.낙냖()), (int)ColoringScheme.Profitability),
                };

                // con1 ties visibility to the scheme selector holding Profitability, and con2 to
                // it holding Side; both use the selector's name, UniqueId plus g.qf.낙낟(), which
                // must match the selector added just below.
                var con1 = new SettingItemRelationVisibility(this.UniqueId + g.qf.낙낟(), coloringSchemes.GetItemByValue((int)ColoringScheme.Profitability));
                var con2 = new SettingItemRelationVisibility(this.UniqueId + g.qf.낙낟(), coloringSchemes.GetItemByValue((int)ColoringScheme.Side));

                settings.Add(new SettingItemSelectorLocalized(this.UniqueId + g.qf.낙낟(),
                    coloringSchemes.GetItemByValue((int)this.ColoringScheme), // start value
                    coloringSchemes, // values
                    20
                    )
                {
                    Text = loc._(g.qf.넌낝(), null, g.qf.낙냖()),
                    Relation = this.visibilityRelation,
                    SeparatorGroup = this.generalSeparatorGroup
                });


                // Each base single-color plate item gets con2, so it shows under Side. A new pair
                // item with profit and loss colors copies its Text and separator group and gets
                // con1. For example, switching the selector from Side to Profitability hides the
                // plate background item and shows its pair item in its place.
                var plateBackSetting = settings.GetItemByName(this.UniqueId + g.qf.납낿());
                plateBackSetting.Relation = con2;
                // The pair starts from the current profit and loss colors. Color1 is profit and
                // Color2 is loss, which matches how the setter unpacks it.
                var backProfitStyleBorderSetting = new SettingItemPairColor(this.UniqueId + g.qf.낙냆(),
                    new PairColor(this.ProfitPlateStyle.Color, this.LossPlateStyle.Color, loc._(g.qf.낙냘(), null, g.qf.낙냖()), loc._(g.qf.낙날(), null, g.qf.낙냖())),
                    30)
                {
                    Text = plateBackSetting.Text,
                    Relation = con1,
                    SeparatorGroup = plateBackSetting.SeparatorGroup
                };

                var plateHoverSetting = settings.GetItemByName(this.UniqueId + g.qf.납낭());
                plateHoverSetting.Relation = con2;
                var backProfitHoverStyleSetting = new SettingItemPairColor(this.UniqueId + g.qf.낙남(),
                    new PairColor(this.ProfitPlateHoverStyle.Color, this.LossPlateHoverStyle.Color, loc._(g.qf.낙냘(), null, g.qf.낙냖()), loc._(g.qf.낙날(), null, g.qf.낙냖())),
                    40)
                {
                    Text = plateHoverSetting.Text,
                    Relation = con1,
                    SeparatorGroup = plateHoverSetting.SeparatorGroup
                };

                var plateTextSetting = settings.GetItemByName(this.UniqueId + g.qf.납냶());
                plateTextSetting.Relation = con2;
                var pnlTextStyleSetting = new SettingItemPairColor(this.UniqueId + g.qf.낙낺(),
                    new PairColor(this.ProfitPlateTextStyle.Color, this.LossPlateTextStyle.Color, loc._(g.qf.낙냘(), null, g.qf.낙냖()), loc._(g.qf.낙날(), null, g.qf.낙냖())),
                    40)
                {
                    Text = plateTextSetting.Text,
                    Relation = con1,
                    SeparatorGroup = plateTextSetting.SeparatorGroup
                };

                var plateTextHoverSetting = settings.GetItemByName(this.UniqueId + g.qf.납낰());
                plateTextHoverSetting.Relation = con2;
                var pnlHoverTextStyleSetting = new SettingItemPairColor(this.UniqueId + g.qf.낙낚(),
                    new PairColor(this.ProfitPlateTextHoverStyle.Color, this.LossPlateTextHoverStyle.Color, loc._(g.qf.낙냘(), null, g.qf.낙냖()), loc._(g.qf.낙날(), null, g.qf.낙냖())),
                    50)
                {
                    Text = plateTextHoverSetting.Text,
                    Relation = con1,
                    SeparatorGroup = plateTextHoverSetting.SeparatorGroup
                };

                // The four pair items are added after all of them are built; their names are the
                // keys the setter looks for in the dictionary.
                settings.Add(backProfitStyleBorderSetting);
                settings.Add(backProfitHoverStyleSetting);
                settings.Add(pnlTextStyleSetting);
                settings.Add(pnlHoverTextStyleSetting);

                // Visibility relation for the profitability coloring scheme.
                var priceScaleMarkerVisibility = new SettingItemRelationVisibility(
                    new Dictionary<string, IEnumerable<object>> { { this.UniqueId + g.qf.납냤(), new List<object> { true } }, { this.UniqueId + g.qf.낙낟(), new List<object> { coloringSchemes.GetItemByValue((int)ColoringScheme.Profitability) } } })
                {
                    // With AND, the marker pair item is visible only when the setting named
                    // UniqueId plus g.qf.납냤() is true and the scheme is Profitability; if either
                    // condition fails, it is hidden.
                    MultipleRelationCondition = MultipleRelationCondition.AND
                };

                // Same two conditions keyed to the Side scheme; it goes on the base single-color
                // marker items, while the pair items get the Profitability relation.
                var priceScaleMarkerVisibility2 = new SettingItemRelationVisibility(
                   new Dictionary<string, IEnumerable<object>> { { this.UniqueId + g.qf.납냤(), new List<object> { true } }, { this.UniqueId + g.qf.낙낟(), new List<object> { coloringSchemes.GetItemByValue((int)ColoringScheme.Side) } } })
                {
                    MultipleRelationCondition = MultipleRelationCondition.AND
                };

                // The base marker color item moves under the Side relation. Its pair counterpart
                // reuses its separator group but gets its own localized Text instead of copying
                // the base item's.
                var priceScaleMarkerSetting = settings.GetItemByName(this.UniqueId + g.qf.납냭());
                priceScaleMarkerSetting.Relation = priceScaleMarkerVisibility2;
                settings.Add(new SettingItemPairColor(this.UniqueId + g.qf.낙냸(),
                    new PairColor(this.ProfitPriceScaleMarkerColor, this.LossPriceScaleMarkerColor, loc._(g.qf.낙냘(), null, g.qf.낙냖()), loc._(g.qf.낙날(), null, g.qf.낙냖())), 100)
                {
                    Text = loc._(g.qf.냬낿(), null, g.qf.낙냖()),
                    SeparatorGroup = priceScaleMarkerSetting.SeparatorGroup,
                    Relation = priceScaleMarkerVisibility,
                });

                // The marker font color follows the same split, and here the pair item copies the
                // base item's Text.
                var priceScaleMarkerFontSetting = settings.GetItemByName(this.UniqueId + g.qf.납냣());
                priceScaleMarkerFontSetting.Relation = priceScaleMarkerVisibility2;
                settings.Add(new SettingItemPairColor(this.UniqueId + g.qf.낙낸(),
                    new PairColor(this.ProfitPriceScaleMarkerFontColor, this.LossPriceScaleMarkerFontColor, loc._(g.qf.낙냘(), null, g.qf.낙냖()), loc._(g.qf.낙날(), null, g.qf.낙냖())), 120)
                {
                    Text = priceScaleMarkerFontSetting.Text,
                    SeparatorGroup = priceScaleMarkerFontSetting.SeparatorGroup,
                    Relation = priceScaleMarkerVisibility
                });

                // Visibility relation for the profitability coloring scheme.
                var priceLineVisibility = new SettingItemRelationVisibility(
                    new Dictionary<string, IEnumerable<object>> { { this.UniqueId + g.qf.납냤(), new List<object> { true } }, { this.UniqueId + g.qf.낙낟(), new List<object> { coloringSchemes.GetItemByValue((int)ColoringScheme.Profitability) } } })
                {
                    MultipleRelationCondition = MultipleRelationCondition.AND
                };

                // Built as separate instances with the same conditions as the marker relations,
                // one Profitability and one Side relation for the price-line items.
                var priceLineVisibility2 = new SettingItemRelationVisibility(
                   new Dictionary<string, IEnumerable<object>> { { this.UniqueId + g.qf.납냤(), new List<object> { true } }, { this.UniqueId + g.qf.낙낟(), new List<object> { coloringSchemes.GetItemByValue((int)ColoringScheme.Side) } } })
                {
                    MultipleRelationCondition = MultipleRelationCondition.AND
                };

                // The price-line color follows the same split: the base single color shows under
                // Side, and the profit/loss pair shows under Profitability.
                var priceLineColorSetting = settings.GetItemByName(this.UniqueId + g.qf.납낗());
                priceLineColorSetting.Relation = priceLineVisibility2;
                settings.Add(new SettingItemPairColor(this.UniqueId + g.qf.낙낦(),
                    new PairColor(this.ProfitPriceLineColor, this.LossPriceLineColor, loc._(g.qf.낙냘(), null, g.qf.낙냖()), loc._(g.qf.낙날(), null, g.qf.낙냖())), 150)
                {
                    Text = priceLineColorSetting.Text,
                    SeparatorGroup = priceLineColorSetting.SeparatorGroup,
                    Relation = priceLineVisibility
                });

                // First throws InvalidOperationException if the base list has no item with this
                // name. Only the item's Text is replaced here, and its relation stays as the base
                // set it.
                var priceLabelVisibilityRelation = settings.First(a => a.Name == this.UniqueId + g.qf.납넄());
                priceLabelVisibilityRelation.Text = loc._(g.qf.낙낽(), null, g.qf.낙냖());

                return settings;
            }
            set
            {
                // Wraps value in a SettingsHolder and converts it to a string-keyed dictionary, so
                // each pair item can be found with TryGetValue under the name the getter gave it.
                var settingsModel = (Dictionary<string, SettingItem>)new SettingsHolder(value);

                // update style from settings, but only if the setting exists
                var pnlTypeSelectItem = value.GetItemByName(g.qf.냯낿())?.Value as SelectItem;
                // A missing item, or a value that is not a SelectItem, is skipped and leaves the
                // current PnLType unchanged; the scheme below follows the same rule.
                if (pnlTypeSelectItem != null)
                    this.PnLType = (ChartTradingToolsRendererPnlType)pnlTypeSelectItem.Value;

                var coloringSchemeSelectItem = value.GetItemByName(this.UniqueId + g.qf.낙낟())?.Value as SelectItem;
                if (coloringSchemeSelectItem != null)
                    this.ColoringScheme = (ColoringScheme)coloringSchemeSelectItem.Value;

                SettingItem sett;
                // When a pair item is present and holds a PairColor, Color1 goes to the profit
                // side and Color2 to the loss side; otherwise the current colors stay. The base
                // single-color items are not read here and are left to base.Settings at the end.
                if (settingsModel.TryGetValue(this.UniqueId + g.qf.낙냆(), out sett))
                {
                    var pc = sett.Value as PairColor;
                    if (pc != null)
                    {
                        this.ProfitPlateStyle.Color = pc.Color1;
                        this.LossPlateStyle.Color = pc.Color2;
                    }
                }

                if (settingsModel.TryGetValue(this.UniqueId + g.qf.낙남(), out sett))
                {
                    var pc = sett.Value as PairColor;
                    if (pc != null)
                    {
                        this.ProfitPlateHoverStyle.Color = pc.Color1;
                        this.LossPlateHoverStyle.Color = pc.Color2;
                    }
                }

                if (settingsModel.TryGetValue(this.UniqueId + g.qf.낙낺(), out sett))
                {
                    var pc = sett.Value as PairColor;
                    if (pc != null)
                    {
                        this.ProfitPlateTextStyle.Color = pc.Color1;
                        this.LossPlateTextStyle.Color = pc.Color2;
                    }
                }

                if (settingsModel.TryGetValue(this.UniqueId + g.qf.낙낚(), out sett))
                {
                    var pc = sett.Value as PairColor;
                    if (pc != null)
                    {
                        this.ProfitPlateTextHoverStyle.Color = pc.Color1;
                        this.LossPlateTextHoverStyle.Color = pc.Color2;
                    }
                }


                // These go through the color setters, so each applied pair rebuilds both marker
                // brushes; the font pair below does the same for the font brushes.
                if (settingsModel.TryGetValue(this.UniqueId + g.qf.낙냸(), out sett))
                {
                    var pc = sett.Value as PairColor;
                    if (pc != null)
                    {
                        this.ProfitPriceScaleMarkerColor = pc.Color1;
                        this.LossPriceScaleMarkerColor = pc.Color2;
                    }
                }

                if (settingsModel.TryGetValue(this.UniqueId + g.qf.낙낸(), out sett))
                {
                    var pc = sett.Value as PairColor;
                    if (pc != null)
                    {
                        this.ProfitPriceScaleMarkerFontColor = pc.Color1;
                        this.LossPriceScaleMarkerFontColor = pc.Color2;
                    }
                }

                // The price-line colors use the equality-guarded setters, so an unchanged color
                // keeps its existing pen.
                if (settingsModel.TryGetValue(this.UniqueId + g.qf.낙낦(), out sett))
                {
                    var pc = sett.Value as PairColor;
                    if (pc != null)
                    {
                        this.ProfitPriceLineColor = pc.Color1;
                        this.LossPriceLineColor = pc.Color2;
                    }
                }

                // The base setter runs last, after the derived values have been applied from the
                // same list.
                base.Settings = value;
            }
        }

        #endregion

        #region Other methods

        /// <summary>
        /// Lets the base react first, then reseeds every color this class owns from the new theme,
        /// overwriting any colors chosen through settings.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            this.ApplyThemeColors();
        }

        /// <summary>
        /// Reads the selected theme once and gives the buy colors to the profit side and the sell
        /// colors to the loss side. Text colors use SecondaryBackColor and marker fonts use
        /// PrimaryTextColor on both sides, so until settings change them, the sides differ only in
        /// background, hover, marker and line colors.
        /// </summary>
        private void ApplyThemeColors()
        {
            var theme = Application.Instance.Themes.SelectedTheme;

            this.ProfitPlateTextStyle.Color = theme.SecondaryBackColor;
            this.ProfitPlateTextHoverStyle.Color = theme.SecondaryBackColor;

            this.ProfitPriceScaleMarkerColor = theme.BuyColor;
            this.LossPriceScaleMarkerColor = theme.SellColor;

            this.LossPlateTextStyle.Color = theme.SecondaryBackColor;
            this.LossPlateTextHoverStyle.Color = theme.SecondaryBackColor;

            // Going through the property setters builds the pens and brushes as a side effect. On
            // a theme change that leaves BuyColor unchanged, the profit pen is kept.
            this.ProfitPriceLineColor = theme.BuyColor;

            this.ProfitPlateStyle.Color = theme.BuyColor;
            this.ProfitPlateHoverStyle.Color = theme.BuyHoverColor;
            this.ProfitPriceScaleMarkerFontColor = theme.PrimaryTextColor;
            this.LossPriceScaleMarkerFontColor = theme.PrimaryTextColor;
            this.LossPriceLineColor = theme.SellColor;
            this.LossPlateStyle.Color = theme.SellColor;
            this.LossPlateHoverStyle.Color = theme.SellHoverColor;

            // PriceLabelBackgroundStyle and PriceLabelTextStyle are inherited members, themed here
            // alongside the P&L colors.
            this.PriceLabelBackgroundStyle.Color = theme.MiddleBackColor;
            this.PriceLabelTextStyle.Color = theme.PrimaryTextColor;
        }

        /// <summary>
        /// Builds the pen from the field color and the inherited PriceLineWidth and PriceLineStyle,
        /// so it must run after any of the three has been stored.
        /// </summary>
        private void UpdateProfitPriceLinePen()
        {
            this.ProfitPriceLinePen = Utils.ProcessPen(this.profitPriceLineColor, this.PriceLineWidth, this.PriceLineStyle);
        }

        /// <summary>
        /// Same as the profit helper but with the loss color. Both helpers share width and style,
        /// so the two lines differ only in color.
        /// </summary>
        private void UpdateLossPriceLinePen()
        {
            this.LossPriceLinePen = Utils.ProcessPen(this.lossPriceLineColor, this.PriceLineWidth, this.PriceLineStyle);
        }


        #endregion

        #endregion
    }
}
