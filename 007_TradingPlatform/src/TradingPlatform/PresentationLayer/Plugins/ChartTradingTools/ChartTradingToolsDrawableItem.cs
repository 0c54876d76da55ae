/*
 * Holds the display settings for chart trading tools and the GDI+ pens, brushes and fonts built
 * from them. These settings cover visibility, the arrow line colour, the buy and sell billet
 * colours, the marker icon size and type, and the billet font. Each private colour or size setter
 * rebuilds the drawing object that depends on it, so drawing code can read the pens, brushes and
 * fonts directly. The Settings getter exports the current values as named SettingItems, and its
 * setter reads them back by name. OnThemeChanged resets the colours, fonts, size and billet mode
 * from the selected theme. The constructor sets none of these values.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ChartTradingTools;

using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;

internal partial class ChartTradingToolsDrawableItem : ICustomizable, IThemeChanged
{
    /// <summary>
    /// The three values offered by the TradeMarkerSize selector; GetArrowLineWidth maps them to pen
    /// widths.
    /// </summary>
    private const int TRADE_MARKER_ICON_SIZE_SMALL = 12;
    private const int TRADE_MARKER_ICON_SIZE_MEDIUM = 18;
    private const int TRADE_MARKER_ICON_SIZE_BIG = 24;

    private bool visible;
    private bool isBackground;
    private bool isLineHidden;

    private Color arrowMarkerColor;
    /// <summary>
    /// Rebuilt only when ArrowMarkerColor is assigned, so its width reflects the TradeMarkerSize at
    /// that moment.
    /// </summary>
    private Pen linePen;
    private Brush arrowMarkerBrush;

    private Color buyBilletBackColor;
    private Brush buyBilletBackBrush;

    private Color buyBilletTextColor;
    private Brush buyBilletTextBrush;

    private Color sellBilletBackColor;
    private Brush sellBilletBackBrush;

    private Color sellBilletTextColor;
    private Brush sellBilletTextBrush;

    private int tradeMarkerSize;
    private Font tradeMarkerIconFont;

    private Font tradeBilletFont;

    /// <summary>
    /// Raised only by the Settings setter, and only when a Visible item is present; the argument is
    /// true when that item's change reason is User.
    /// </summary>
    internal event Action<bool> NeedUpdate;

    /// <summary>
    /// Stored as an enum for the settings selector, but exposed as a bool through ShowTradeBillets.
    /// </summary>
    private ChartTradingToolsTradeBilletDisplayType showTradeBillets;
    private MarkerIconType markerType;
    private IChartTradingToolsFontsProvider _fontsProvider;

    public bool Visible { get => this.visible; set => this.visible = value; }
    public bool IsBackground { get => this.isBackground; set => this.isBackground = value; }
    public bool IsLineHidden { get => this.isLineHidden; set => this.isLineHidden = value; }

    public Color ArrowMarkerColor
    {
        get => this.arrowMarkerColor;
        // Builds a new pen and brush from the colour. The pen width comes from GetArrowLineWidth,
        // which reads TradeMarkerSize, so set the size before the colour if the width must follow
        // it. For example, with TradeMarkerSize 0 the width is 1.0; with 18 it is 2.0.
        private set
        {
            this.arrowMarkerColor = value;
            this.LinePen = new Pen(value, this.GetArrowLineWidth());
            this.ArrowMarkerBrush = new SolidBrush(value);
        }
    }
    public Pen LinePen { get => this.linePen; private set => this.linePen = value; }
    public Brush ArrowMarkerBrush { get => this.arrowMarkerBrush; private set => this.arrowMarkerBrush = value; }
    public Color BuyBilletBackColor
    {
        get => this.buyBilletBackColor;
        private set
        {
            this.buyBilletBackColor = value;
            this.BuyBilletBackBrush = new SolidBrush(value);
        }
    }
    public Brush BuyBilletBackBrush { get => this.buyBilletBackBrush; private set => this.buyBilletBackBrush = value; }

    public Color BuyBilletTextColor
    {
        get => this.buyBilletTextColor;
        private set
        {
            this.buyBilletTextColor = value;
            this.BuyBilletTextBrush = new SolidBrush(value);
        }
    }
    public Brush BuyBilletTextBrush { get => this.buyBilletTextBrush; private set => this.buyBilletTextBrush = value; }

    public Color SellBilletBackColor
    {
        get => this.sellBilletBackColor;
        private set
        {
            this.sellBilletBackColor = value;
            this.SellBilletBackBrush = new SolidBrush(value);
        }
    }
    public Brush SellBilletBackBrush { get => this.sellBilletBackBrush; private set => this.sellBilletBackBrush = value; }

    public Color SellBilletTextColor
    {
        get => this.sellBilletTextColor;
        private set
        {
            this.sellBilletTextColor = value;
            this.SellBilletTextBrush = new SolidBrush(value);
        }
    }
    public Brush SellBilletTextBrush { get => this.sellBilletTextBrush; private set => this.sellBilletTextBrush = value; }

    public int TradeMarkerSize
    {
        get => this.tradeMarkerSize;
        // Builds the icon font from ChartIconsFont12's family, style and unit, but with the chosen
        // size. For example, 18 gives an 18-unit font. LinePen is not rebuilt here.
        private set
        {
            this.tradeMarkerSize = value;

            this.TradeMarkerIconFont = new Font(
                Resources.Fonts.ChartIconsFont12.FontFamily,
                value,
                Resources.Fonts.ChartIconsFont12.Style,
                Resources.Fonts.ChartIconsFont12.Unit);
        }
    }
    public Font TradeMarkerIconFont { get => this.tradeMarkerIconFont; private set => this.tradeMarkerIconFont = value; }
    public Font TradeBilletFont { get => this.tradeBilletFont; private set => this.tradeBilletFont = value; }
    public MarkerIconType MarkerType { get => this.markerType; private set => this.markerType = value; }

    public bool ShowTradeBillets
    {
        // True only for MarkerAndLabel. Setting false stores Marker, so the bool covers just these
        // two enum values.
        get => this.showTradeBillets == ChartTradingToolsTradeBilletDisplayType.MarkerAndLabel;
        set =>
            this.showTradeBillets = value
                ? ChartTradingToolsTradeBilletDisplayType.MarkerAndLabel
                : ChartTradingToolsTradeBilletDisplayType.Marker;
    }
    public IChartTradingToolsFontsProvider FontsProvider { get => _fontsProvider; private set => _fontsProvider = value; }

    /// <summary>
    /// Only the fonts provider is stored. The colours, pens, brushes and fonts are first assigned
    /// by OnThemeChanged or by the Settings setter.
    /// </summary>
    public ChartTradingToolsDrawableItem(IChartTradingToolsFontsProvider fontsProvider)
    {
        FontsProvider = fontsProvider;
    }

    public IList<SettingItem> Settings
    {
        get
        {
            // All items after the Visible switch share one relation on Visible with the value
            // true. The numbers passed to each item (20 to 60) are its ordering weight; both
            // colour pairs use 40.
            List<SettingItem> settings = [];
            var settingItemRelationVisibility = new SettingItemRelationVisibility(nameof(Visible), [true]);

            settings.Add(new SettingItemBooleanSwitcher(nameof(Visible), Visible, 20) { Text = loc._(nameof(Visible), null, nameof(ChartTradingToolsDrawableItem)) });

            // When the line is hidden, no ArrowMarkerColor item is exported, so the setter later
            // finds no key and leaves the arrow colour unchanged.
            if (!IsLineHidden)
            {
                settings.Add(new SettingItemColor(nameof(ArrowMarkerColor), ArrowMarkerColor, 30)
                {
                    Text = loc._(nameof(ArrowMarkerColor), null, nameof(ChartTradingToolsDrawableItem)),
                    ColorText = loc._(nameof(ArrowMarkerColor) + "Text", null, nameof(ChartTradingToolsDrawableItem)),
                    Relation = settingItemRelationVisibility
                });
            }

            // The selected value is the enum cast to int, matched against the two offered items 0
            // and 1.
            settings.Add(new SettingItemSelectorLocalized(nameof(ShowTradeBillets), new SelectItem(nameof(ShowTradeBillets), (int)showTradeBillets), [
                new SelectItem(loc._(nameof(ShowTradeBillets) + "Item1", null, nameof(ChartTradingToolsDrawableItem)), 0),
                new SelectItem(loc._(nameof(ShowTradeBillets) + "Item2", null, nameof(ChartTradingToolsDrawableItem)), 1),
            ], 32)
            {
                Text = loc._(nameof(ShowTradeBillets), null, nameof(ChartTradingToolsDrawableItem)),
                Relation = settingItemRelationVisibility
            });

            settings.Add(new SettingItemSelectorLocalized(nameof(MarkerType), new SelectItem(nameof(MarkerType), (int)MarkerType), [
                new SelectItem(loc._(nameof(MarkerType) + "Item1", null, nameof(ChartTradingToolsDrawableItem)), 0),
                new SelectItem(loc._(nameof(MarkerType) + "Item2", null, nameof(ChartTradingToolsDrawableItem)), 1),
            ], 33)
            {
                Text = loc._(nameof(MarkerType), null, nameof(ChartTradingToolsDrawableItem)),
                Relation = settingItemRelationVisibility
            });

            // Here the selectable values are the pixel sizes 12, 18 and 24 themselves, not
            // indexes, so the setter can cast them straight back to TradeMarkerSize.
            settings.Add(new SettingItemSelectorLocalized(nameof(TradeMarkerSize), new SelectItem(nameof(TradeMarkerSize), TradeMarkerSize), [
                new SelectItem(loc._(nameof(TradeMarkerSize) + "Item1", null, nameof(ChartTradingToolsDrawableItem)), TRADE_MARKER_ICON_SIZE_SMALL),
                new SelectItem(loc._(nameof(TradeMarkerSize) + "Item2", null, nameof(ChartTradingToolsDrawableItem)), TRADE_MARKER_ICON_SIZE_MEDIUM),
                new SelectItem(loc._(nameof(TradeMarkerSize) + "Item3", null, nameof(ChartTradingToolsDrawableItem)), TRADE_MARKER_ICON_SIZE_BIG),
            ], 35)
            {
                Text = loc._(nameof(TradeMarkerSize), null, nameof(ChartTradingToolsDrawableItem)),
                Relation = settingItemRelationVisibility
            });

            // Color1 carries the text colour and Color2 the back colour. The setter unpacks them
            // in the same order.
            settings.Add(new SettingItemPairColor(nameof(BuyBilletTextColor), new PairColor(BuyBilletTextColor, BuyBilletBackColor, loc._("TextColor", null, nameof(ChartTradingToolsDrawableItem)), loc._("BackColor", null, nameof(ChartTradingToolsDrawableItem))), 40)
            {
                Text = loc._(nameof(BuyBilletTextColor), null, nameof(ChartTradingToolsDrawableItem)),
                Relation = settingItemRelationVisibility
            });

            settings.Add(new SettingItemPairColor(nameof(SellBilletTextColor), new PairColor(SellBilletTextColor, SellBilletBackColor, loc._("TextColor", null, nameof(ChartTradingToolsDrawableItem)), loc._("BackColor", null, nameof(ChartTradingToolsDrawableItem))), 40)
            {
                Text = loc._(nameof(SellBilletTextColor), null, nameof(ChartTradingToolsDrawableItem)),
                Relation = settingItemRelationVisibility
            });

            settings.Add(new SettingItemFont(nameof(TradeBilletFont), TradeBilletFont, 50)
            {
                Text = loc._(nameof(TradeBilletFont), null, nameof(ChartTradingToolsDrawableItem)),
                Relation = settingItemRelationVisibility
            });

            settings.Add(new SettingItemBoolean(nameof(IsBackground), IsBackground, 60)
            {
                Text = loc._(nameof(IsBackground), null, nameof(ChartTradingToolsDrawableItem)),
                Relation = settingItemRelationVisibility
            });

            return settings;
        }

        set
        {
            // Items are looked up by name, so a missing key leaves that property unchanged.
            // Visible and the colour pairs are type-checked with patterns and skipped on a
            // mismatch. The remaining keys use direct casts, which throw if the value has another
            // type.
            Dictionary<string, SettingItem> settings = new SettingsHolder(value);
            if (settings.TryGetValue(nameof(Visible), out SettingItem item) && item.Value is bool visible)
            {
                Visible = visible;
                // Only this key raises NeedUpdate. Colour, font and size changes update the
                // properties without raising it.
                NeedUpdate?.Invoke(item.ValueChangingReason == SettingItemValueChangingReason.User);
            }

            if (settings.TryGetValue(nameof(BuyBilletTextColor), out item) && item.Value is PairColor colors)
            {
                BuyBilletTextColor = colors.Color1;
                BuyBilletBackColor = colors.Color2;
            }

            if (settings.TryGetValue(nameof(SellBilletTextColor), out item) && item.Value is PairColor colorsSell)
            {
                SellBilletTextColor = colorsSell.Color1;
                SellBilletBackColor = colorsSell.Color2;
            }

            if (settings.TryGetValue(nameof(ArrowMarkerColor), out item))
            {
                // ArrowMarkerColor is applied before TradeMarkerSize further down, so LinePen gets
                // its width from the previous marker size. For example, a switch from 12 to 24 in
                // one call keeps a width of 1.0 until the colour is set again.
                ArrowMarkerColor = (Color)item.Value;
            }

            if (settings.TryGetValue(nameof(TradeBilletFont), out item))
            {
                TradeBilletFont = (Font)item.Value;
            }

            if (settings.TryGetValue(nameof(TradeMarkerSize), out item))
            {
                // The SelectItem value is unboxed to int; the getter offers only 12, 18 or 24.
                TradeMarkerSize = (int)((SelectItem)item.Value).Value;
            }

            if (settings.TryGetValue(nameof(ShowTradeBillets), out item))
            {
                // Goes through the bool property, so any value other than MarkerAndLabel collapses
                // to Marker.
                ChartTradingToolsTradeBilletDisplayType displayType = (ChartTradingToolsTradeBilletDisplayType)((SelectItem)item.Value).Value;
                ShowTradeBillets = displayType == ChartTradingToolsTradeBilletDisplayType.MarkerAndLabel;
            }

            if (settings.TryGetValue(nameof(MarkerType), out item))
            {
                MarkerType = (MarkerIconType)((SelectItem)item.Value).Value;
            }

            if (settings.TryGetValue(nameof(IsBackground), out item))
            {
                IsBackground = (bool)item.Value;
            }
        }
    }

    /// <summary>
    /// Resets only the colours, billet font, marker size and billet mode; Visible, IsBackground,
    /// MarkerType and IsLineHidden keep their values. The arrow colour is set first, so its pen
    /// width uses the previous size: on a first call the size is 0 and the width is 1.0.
    /// </summary>
    public void OnThemeChanged()
    {
        ArrowMarkerColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        BuyBilletBackColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
        BuyBilletTextColor = Application.Instance.Themes.SelectedTheme.BuyColor;
        SellBilletBackColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
        SellBilletTextColor = Application.Instance.Themes.SelectedTheme.SellColor;

        // The billet font is a 12-pixel regular font from the chart icons font family.
        TradeBilletFont = new Font(ChartIconsProvider.GetIconsFontFamily(), 12f, FontStyle.Regular, GraphicsUnit.Pixel);

        TradeMarkerSize = TRADE_MARKER_ICON_SIZE_SMALL;

        // Writes the field directly. This matches what assigning ShowTradeBillets = false would
        // store, and, as elsewhere in this method, no NeedUpdate event is raised.
        showTradeBillets = ChartTradingToolsTradeBilletDisplayType.Marker;
    }

    /// <summary>
    /// Depends how big trade sign is.
    /// </summary>
    private float GetArrowLineWidth() => TradeMarkerSize switch
    {
        TRADE_MARKER_ICON_SIZE_SMALL => 1.0f,
        TRADE_MARKER_ICON_SIZE_MEDIUM => 2.0f,
        TRADE_MARKER_ICON_SIZE_BIG => 2.0f,
        _ => 1.0f,
    };
}
