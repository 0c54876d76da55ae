/*
 * Holds the display and alert options of a depth-of-market chart surface and converts them to and
 * from a flat list of SettingItem entries. The Settings getter builds one item per option, keyed
 * by a DomSurfaceStrings constant, and links dependent items to visibility relations so they
 * appear only for a chosen mode. The setter reads the same keys back and passes each current value
 * as the fallback for a missing key. ThemeChanged copies colors from the selected application
 * theme and rebuilds the trade fill and border colors, while changing TradeMarkerOpacity reapplies
 * only the alpha to the existing fills. The three market depth alerts created in the constructor
 * are stored as nested groups named by alert id.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

using System.Drawing;
using BusinessLayer;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;
using Strings = TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface.DomSurfaceStrings;

public class DomSurfaceSettings : ICustomizable
{
    public const int MIN_WIDTH_PIXELS = 5;
    /// <summary>
    /// The initial values below are what a fresh instance reports until the Settings setter or
    /// ThemeChanged overwrites them, and they are also what the setter keeps when a key is absent.
    /// </summary>
    private bool showBidAskLine = true;
    private TradesOrderFlowLevel2ColoringMode level2ColoringMode = TradesOrderFlowLevel2ColoringMode.Heatmap;
    private int domLevelsContrast = 100;
    private int domLevelsCount = 10;
    /// <summary>
    /// The 60-minute default matches the 1-hour entry of the history depth selector built in
    /// Settings; a stored 0, the unlimited entry, becomes TimeSpan.Zero.
    /// </summary>
    private TimeSpan historyDepth = TimeSpan.FromMinutes(60);
    private int maxPointCount = 300000;
    private int tradeMarkerSize = 50;
    private int tradeMarkerOpacity = 60;
    private double minimalTradeSize;
    private TradesOrderTalveZosSizeMode tradesSizeMode;
    private double customTradeSize;
    private Level2OrderFlowSizeMode level2sizeMode;
    private double customLevel2MinSize;
    private double customLevel2MaxSize;
    /// <summary>
    /// The upper cutoff is edited in the 80 to 100 range and consumed through
    /// NormalizedLevel2UpperCutOff; the default 100 normalizes to 100.
    /// </summary>
    private int level2UpperCutOff = 100;
    private int level2LowerCutOff;
    private TradesMarkerSizeType tradeMarkerSizeType;
    private TradesMarkerType tradeMarkerType;
    private int tradeMarkerFixedSize = 10;
    /// <summary>
    /// Each ColorResource is created once and never replaced, so code holding the returned instance
    /// sees later assignments to its Color property; only the Color inside is swapped.
    /// </summary>
    private readonly ColorResource tradeBuyColor = new ColorResource();
    private readonly ColorResource tradeSellColor = new ColorResource();
    private readonly ColorResource tradeNoneColor = new ColorResource();
    private readonly ColorResource tradeBuyBorderColor = new ColorResource();
    private readonly ColorResource tradeSellBorderColor = new ColorResource();
    private readonly ColorResource tradeNoneBorderColor = new ColorResource();
    private readonly ColorResource monochromeColor = new ColorResource();
    private readonly ColorResource bichromeBuyColor = new ColorResource();
    private readonly ColorResource bichromeSellColor = new ColorResource();
    /// <summary>
    /// Stays null until a non-null symbol is assigned, because the CurrentSymbol setter ignores
    /// null.
    /// </summary>
    private Symbol? currentSymbol;
    /// <summary>
    /// Copied from the symbol and consulted only when the stored trade coloring scheme is None.
    /// </summary>
    private DeltaCalculationType deltaCalculationType;
    /// <summary>
    /// There are two scheme fields: the ForSettings one is the user's choice, which may be None,
    /// and the other is the effective scheme that None is resolved into.
    /// </summary>
    private TradesColoringSchemeType tradeColoringSchemeTypeForSettings;
    private TradesColoringSchemeType tradeColoringSchemeType;
    /// <summary>
    /// Heatmap stops are plain Color values, Color.Empty until ThemeChanged or the Settings setter
    /// assigns them.
    /// </summary>
    private Color heatmapColor1;
    private Color heatmapColor2;
    private Color heatmapColor3;
    private Color heatmapColor4;
    private Color heatmapColor5;
    private int heatmapColorSet1 = 101;
    private int heatmapColorSet2 = 101;
    private int heatmapColorSet3 = 101;
    private int heatmapColorSet4 = 101;
    private bool extendPriceLevels;
    private bool showDomLevels = true;
    private bool showLastLine;
    private readonly ColorResource lastLineColor = new ColorResource();
    private readonly ColorResource bidLineColor = new ColorResource();
    private readonly ColorResource askLineColor = new ColorResource();
    /// <summary>
    /// The three alerts are fixed at construction; MarketDepthAlerts lists the same instances, and
    /// the Settings setter addresses them through these fields by Id.
    /// </summary>
    private readonly DomSurfaceMarketDepthAlert marketDepthAlert1;
    private readonly DomSurfaceMarketDepthAlert marketDepthAlert2;
    private readonly DomSurfaceMarketDepthAlert marketDepthAlert3;
    public readonly List<DomSurfaceMarketDepthAlert> MarketDepthAlerts;

    /// <summary>
    /// Properties with a private setter change only inside this class, through the Settings setter
    /// or ThemeChanged.
    /// </summary>
    public bool ShowBidAskLine { get => this.showBidAskLine; private set => this.showBidAskLine = value; }

    public TradesOrderFlowLevel2ColoringMode Level2ColoringMode { get => this.level2ColoringMode; set => this.level2ColoringMode = value; }

    public int DomLevelsContrast { get => this.domLevelsContrast; set => this.domLevelsContrast = value; }

    public int DomLevelsCount { get => this.domLevelsCount; set => this.domLevelsCount = value; }

    public TimeSpan HistoryDepth { get => this.historyDepth; private set => this.historyDepth = value; }

    public int MaxPointCount { get => this.maxPointCount; private set => this.maxPointCount = value; }

    public int TradeMarkerSize { get => this.tradeMarkerSize; set => this.tradeMarkerSize = value; }

    public double MinimalTradeSize { get => this.minimalTradeSize; set => this.minimalTradeSize = value; }

    /// <summary>
    /// Assigning opacity immediately reapplies the new alpha to the current buy, sell and neutral
    /// fill colors and keeps their RGB parts; border colors are not re-alphaed.
    /// </summary>
    public int TradeMarkerOpacity { get => this.tradeMarkerOpacity; set { this.tradeMarkerOpacity = value; this.UpdateTradesColors(false); } }

    public TradesOrderTalveZosSizeMode TradesSizeMode { get => this.tradesSizeMode; set => this.tradesSizeMode = value; }

    public double CustomTradeSize { get => this.customTradeSize; set => this.customTradeSize = value; }

    public Level2OrderFlowSizeMode Level2SizeMode { get => this.level2sizeMode; set => this.level2sizeMode = value; }

    public double CustomLevel2MinSize { get => this.customLevel2MinSize; set => this.customLevel2MinSize = value; }

    public double CustomLevel2MaxSize { get => this.customLevel2MaxSize; set => this.customLevel2MaxSize = value; }

    public int Level2UpperCutOff { get => this.level2UpperCutOff; set => this.level2UpperCutOff = value; }

    /// <summary>
    /// Maps the 80 to 100 cutoff onto 5 to 100 in steps of 5. For example, 90 gives (90-80)*5 = 50,
    /// 100 gives 100, and 81 gives 5. Anything below 81 yields zero or less and is clamped to 5,
    /// while values above 100 are clamped to 100.
    /// </summary>
    public int NormalizedLevel2UpperCutOff => Math.Clamp((this.Level2UpperCutOff - 80) * 5, 5, 100);

    public int Level2LowerCutOff { get => this.level2LowerCutOff; set => this.level2LowerCutOff = value; }

    public TradesMarkerSizeType TradeMarkerSizeType { get => this.tradeMarkerSizeType; private set => this.tradeMarkerSizeType = value; }

    public TradesMarkerType TradeMarkerType { get => this.tradeMarkerType; private set => this.tradeMarkerType = value; }

    public int TradeMarkerFixedSize { get => this.tradeMarkerFixedSize; private set => this.tradeMarkerFixedSize = value; }

    public Symbol? CurrentSymbol
    {
        get => this.currentSymbol;
        set
        {
            // A null assignment is ignored, so a symbol once set cannot be cleared here. A
            // non-null symbol also refreshes the delta calculation type, but the effective scheme
            // is recomputed only when TradeColoringSchemeTypeForSettings is next assigned.
            if (value != null)
            {
                this.currentSymbol = value;
                this.deltaCalculationType = value.DeltaCalculationType;
            }
        }
    }

    public TradesColoringSchemeType TradeColoringSchemeTypeForSettings
    {
        get => this.tradeColoringSchemeTypeForSettings;
        private set
        {
            // None means follow the symbol: tick data resolves to AggressorFlag and quotes to
            // TickDirection. For any other delta type, the effective scheme keeps its previous
            // value.
            if (value == TradesColoringSchemeType.None)
            {
                switch (this.deltaCalculationType)
                {
                case DeltaCalculationType.TickData:
                    this.TradeColoringSchemeType = TradesColoringSchemeType.AggressorFlag;
                    break;
                case DeltaCalculationType.Quotes:
                    this.TradeColoringSchemeType = TradesColoringSchemeType.TickDirection;
                    break;
                }
            }
            else
            {
                this.TradeColoringSchemeType = value;
            }
            // The raw choice, including None, is stored so the Settings getter can show the user's
            // selection rather than the resolved scheme.
            this.tradeColoringSchemeTypeForSettings = value;
        }
    }

    public TradesColoringSchemeType TradeColoringSchemeType { get => this.tradeColoringSchemeType; private set => this.tradeColoringSchemeType = value; }

    public ColorResource TradeBuyColor => this.tradeBuyColor;

    public ColorResource TradeSellColor => this.tradeSellColor;

    public ColorResource TradeNoneColor => this.tradeNoneColor;

    public ColorResource TradeBuyBorderColor => this.tradeBuyBorderColor;

    public ColorResource TradeSellBorderColor => this.tradeSellBorderColor;

    public ColorResource TradeNoneBorderColor => this.tradeNoneBorderColor;

    public ColorResource MonochromeColor => this.monochromeColor;

    public ColorResource BichromeBuyColor => this.bichromeBuyColor;

    public ColorResource BichromeSellColor => this.bichromeSellColor;

    public Color HeatmapColor1 { get => this.heatmapColor1; private set => this.heatmapColor1 = value; }
    public Color HeatmapColor2 { get => this.heatmapColor2; private set => this.heatmapColor2 = value; }
    public Color HeatmapColor3 { get => this.heatmapColor3; private set => this.heatmapColor3 = value; }
    public Color HeatmapColor4 { get => this.heatmapColor4; private set => this.heatmapColor4 = value; }
    public Color HeatmapColor5 { get => this.heatmapColor5; private set => this.heatmapColor5 = value; }

    public int HeatmapColorSet1 { get => this.heatmapColorSet1; private set => this.heatmapColorSet1 = value; }
    public int HeatmapColorSet2 { get => this.heatmapColorSet2; private set => this.heatmapColorSet2 = value; }
    public int HeatmapColorSet3 { get => this.heatmapColorSet3; private set => this.heatmapColorSet3 = value; }
    public int HeatmapColorSet4 { get => this.heatmapColorSet4; private set => this.heatmapColorSet4 = value; }

    public bool ExtendPriceLevels { get => this.extendPriceLevels; private set => this.extendPriceLevels = value; }

    public bool ShowDomLevels { get => this.showDomLevels; private set => this.showDomLevels = value; }

    public bool ShowLastLine { get => this.showLastLine; private set => this.showLastLine = value; }

    public ColorResource LastLineColor => this.lastLineColor;

    public ColorResource BidLineColor => this.bidLineColor;

    public ColorResource AskLineColor => this.askLineColor;

    public DomSurfaceSettings()
    {
        // Ids 1, 2 and 3 become part of the group keys DEPTH_ALERT plus Id, so they must stay
        // stable for stored settings to reload into the matching alert.
        this.marketDepthAlert1 = new DomSurfaceMarketDepthAlert(1);
        this.marketDepthAlert2 = new DomSurfaceMarketDepthAlert(2);
        this.marketDepthAlert3 = new DomSurfaceMarketDepthAlert(3);
        this.MarketDepthAlerts = new List<DomSurfaceMarketDepthAlert> { this.marketDepthAlert1, this.marketDepthAlert2, this.marketDepthAlert3 };
    }

    public void ThemeChanged()
    {
        // Heatmap stops 1 to 5 take the theme's secondary background, info, active text, warning
        // and danger colors in that order, overwriting any heatmap colors loaded from settings.
        this.HeatmapColor1 = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
        this.HeatmapColor2 = Application.Instance.Themes.SelectedTheme.InfoColor;
        this.HeatmapColor3 = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
        this.HeatmapColor4 = Application.Instance.Themes.SelectedTheme.WarningColor;
        this.HeatmapColor5 = Application.Instance.Themes.SelectedTheme.DangerColor;

        // The bid and ask lines reuse the theme's buy and sell colors, the same ones given to the
        // bichrome Level2 mode.
        this.BichromeBuyColor.Color = Application.Instance.Themes.SelectedTheme.BuyColor;
        this.BichromeSellColor.Color = Application.Instance.Themes.SelectedTheme.SellColor;
        this.MonochromeColor.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        this.LastLineColor.Color = Application.Instance.Themes.SelectedTheme.AccentHoverColor;
        this.BidLineColor.Color = Application.Instance.Themes.SelectedTheme.BuyColor;
        this.AskLineColor.Color = Application.Instance.Themes.SelectedTheme.SellColor;

        // Passing true rebuilds the trade fills from theme colors instead of reapplying alpha to
        // the current ones, so a theme change also replaces user-edited trade fill and border
        // colors.
        this.UpdateTradesColors(true);
    }

    /// <summary>
    /// When colorsInitialize is true, the fills come from the theme's success, danger and primary
    /// text colors and all three borders from its secondary background; when false, only the alpha
    /// of the existing fills changes.
    /// </summary>
    private void UpdateTradesColors(bool colorsInitialize)
    {
        // Converts a percentage to an alpha byte with truncation: 50 gives (int)127.5 = 127, 100
        // gives 255 and 1 gives (int)2.55 = 2. Color.FromArgb raises ArgumentException for an
        // alpha outside 0 to 255, so an opacity above 100 would throw below.
        var tradeOpacity = (int)(this.TradeMarkerOpacity / 100.0 * 255.0);

        if (colorsInitialize)
        {
            this.TradeBuyColor.Color = Color.FromArgb(tradeOpacity, Application.Instance.Themes.SelectedTheme.SuccessColor);
            this.TradeSellColor.Color = Color.FromArgb(tradeOpacity, Application.Instance.Themes.SelectedTheme.DangerColor);
            this.TradeNoneColor.Color = Color.FromArgb(tradeOpacity, Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
            this.TradeBuyBorderColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            this.TradeSellBorderColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            this.TradeNoneBorderColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
        }
        else
        {
            // Color.FromArgb(alpha, color) keeps the RGB of the current fill and replaces only its
            // alpha, so repeated opacity changes do not compound.
            this.TradeBuyColor.Color = Color.FromArgb(tradeOpacity, this.TradeBuyColor.Color);
            this.TradeSellColor.Color = Color.FromArgb(tradeOpacity, this.TradeSellColor.Color);
            this.TradeNoneColor.Color = Color.FromArgb(tradeOpacity, this.TradeNoneColor.Color);
            this.TradeBuyBorderColor.Color = this.TradeBuyBorderColor.Color;
            this.TradeSellBorderColor.Color = this.TradeSellBorderColor.Color;
            this.TradeNoneBorderColor.Color = this.TradeNoneBorderColor.Color;
        }
    }

    /// <summary>
    /// The getter and setter must use the same DomSurfaceStrings keys. If a key is renamed on one
    /// side only, that option silently keeps its current value on reload, because the setter falls
    /// back to the current value.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get
        {
            var items = new List<SettingItem>();

            // Separator group indices 0, 1 and 2 order the Interface, Level2 and Trades sections,
            // and the SortIndex values order items within them.
            var separatorGroupInterface = new SettingItemSeparatorGroup(loc._(Strings.Interface), 0);
            var separatorGroupLevel2 = new SettingItemSeparatorGroup(loc._(Strings.Level2), 1);
            var separatorGroupTrades = new SettingItemSeparatorGroup(loc._(Strings.Trades), 2);


            items.Add(new SettingItemBoolean(Strings.SHOW_DOM_LEVELS, this.ShowDomLevels)
            {
                Text = loc._(Strings.SHOW_DOM_LEVELS_TITLE), SortIndex = 1, SeparatorGroup = separatorGroupInterface,
            });
            items.Add(new SettingItemBoolean(Strings.EXTEND_PRICE_LEVELS, this.ExtendPriceLevels)
            {
                Text = loc._(Strings.EXTEND_PRICE_LEVELS_TITLE), SortIndex = 2, SeparatorGroup = separatorGroupInterface,
            });
            items.Add(new SettingItemBoolean(Strings.SHOW_BID_ASK_LINE, this.ShowBidAskLine)
            {
                Text = loc._(Strings.SHOW_BID_ASK_LINE_TITLE), SortIndex = 3, SeparatorGroup = separatorGroupInterface,
            });
            // The bid and ask color pickers become visible only while the SHOW_BID_ASK_LINE item
            // is true.
            var relationLines = new SettingItemRelationVisibility(Strings.SHOW_BID_ASK_LINE, true);
            items.Add(new SettingItemColor(Strings.BID_LINE_COLOR, this.BidLineColor.Color)
            {
                Text = loc._(Strings.BID_LINE_COLOR_TITLE), SortIndex = 4, SeparatorGroup = separatorGroupInterface, Relation = relationLines,
            });
            items.Add(new SettingItemColor(Strings.ASK_LINE_COLOR, this.AskLineColor.Color)
            {
                Text = loc._(Strings.ASK_LINE_COLOR_TITLE), SortIndex = 5, SeparatorGroup = separatorGroupInterface, Relation = relationLines,
            });
            // The editor limits are 1 to 10000 levels and a contrast of 1 to 100; the setter does
            // not re-check these bounds.
            items.Add(new SettingItemInteger(Strings.DOM_LEVELS_COUNT, this.DomLevelsCount)
            {
                Text = loc._(Strings.DOM_LEVELS_COUNT_TITLE), Minimum = 1, Maximum = 10000, Increment = 1, SortIndex = 6, SeparatorGroup = separatorGroupInterface,
            });
            items.Add(new SettingItemInteger(Strings.DOM_LEVELS_CONTRAST, this.DomLevelsContrast)
            {
                Text = loc._(Strings.DOM_LEVELS_CONTRAST_TITLE), Minimum = 1, Maximum = 100, Increment = 1, SortIndex = 10, SeparatorGroup = separatorGroupInterface,
            });

            #region Level2 Orderflow

            // The literal values 0 and 1 must equal Level2OrderFlowSizeMode.Auto and Custom. The
            // First lookups below search by those enum values and throw InvalidOperationException
            // if none matches, and the setter casts the stored int straight back to the enum.
            var level2UseCustom = new List<SelectItem>
            {
                new SelectItem(Strings.AUTO, 0),
                new SelectItem(Strings.CUSTOM, 1),
            };

            items.Add(new SettingItemSelectorLocalized(Strings.LEVEL2_SIZE_MODE, level2UseCustom.GetItemByValue((int)this.Level2SizeMode), level2UseCustom)
            {
                Text = loc._(Strings.LEVEL2_SIZE_MODE_TITLE), SortIndex = 12, SeparatorGroup = separatorGroupLevel2,
            });

            // Custom mode shows the explicit min and max order sizes; Auto mode shows the upper
            // and lower cutoffs instead.
            var customRelation = new SettingItemRelationVisibility(Strings.LEVEL2_SIZE_MODE, level2UseCustom.First(entry => (int)entry.Value == (int)Level2OrderFlowSizeMode.Custom));
            var autoRelation = new SettingItemRelationVisibility(Strings.LEVEL2_SIZE_MODE, level2UseCustom.First(entry => (int)entry.Value == (int)Level2OrderFlowSizeMode.Auto));

            // Order sizes accept 0 to 1e12 with ten decimal places and a step of 1e-10.
            items.Add(
                new SettingItemDouble(Strings.LEVEL2_ORDERS_MIN_SIZE, this.CustomLevel2MinSize)
                {
                    Text = loc._(Strings.LEVEL2_ORDERS_MIN_SIZE_TITLE),
                    Minimum = 0,
                    Maximum = 1000000000000,
                    Increment = 0.0000000001,
                    DecimalPlaces = 10,
                    SortIndex = 13,
                    SeparatorGroup = separatorGroupLevel2,
                    Relation = customRelation,
                });
            items.Add(
                new SettingItemDouble(Strings.LEVEL2_ORDERS_MAX_SIZE, this.CustomLevel2MaxSize)
                {
                    Text = loc._(Strings.LEVEL2_ORDERS_MAX_SIZE_TITLE),
                    Minimum = 0,
                    Maximum = 1000000000000,
                    Increment = 0.0000000001,
                    DecimalPlaces = 10,
                    SortIndex = 14,
                    SeparatorGroup = separatorGroupLevel2,
                    Relation = customRelation,
                });
            // The upper cutoff spans 80 to 100 and the lower 0 to 80, so the two ranges touch only
            // at 80; NormalizedLevel2UpperCutOff later rescales the upper value.
            items.Add(
                new SettingItemInteger(Strings.UPPER_CUTOFF, this.Level2UpperCutOff)
                {
                    Text = Strings.UPPER_CUTOFF_TITLE,
                    Minimum = 80,
                    Maximum = 100,
                    Increment = 1,
                    SortIndex = 15,
                    SeparatorGroup = separatorGroupLevel2,
                    Relation = autoRelation,
                });
            items.Add(
                new SettingItemInteger(Strings.LOWER_CUTOFF, this.Level2LowerCutOff)
                {
                    Text = Strings.LOWER_CUTOFF_TITLE,
                    Minimum = 0,
                    Maximum = 80,
                    Increment = 1,
                    SortIndex = 16,
                    SeparatorGroup = separatorGroupLevel2,
                    Relation = autoRelation,
                });

            // Each entry's value is the enum cast to int, and the setter casts the stored int
            // back, so the coloring mode round-trips as an integer.
            var l2Modes = new List<SelectItem>
            {
                new SelectItem(Strings.Level2ColoringModeFullColors, (int)TradesOrderFlowLevel2ColoringMode.Heatmap),
                new SelectItem(Strings.Level2ColoringModeMonochrome, (int)TradesOrderFlowLevel2ColoringMode.Monochrome),
                new SelectItem(Strings.Level2ColoringModeBichrome, (int)TradesOrderFlowLevel2ColoringMode.Bichrome),
            };
            items.Add(new SettingItemSelectorLocalized(Strings.LEVEL2_COLORING_MODE, l2Modes.GetItemByValue((int)this.Level2ColoringMode), l2Modes)
            {
                Text = loc._(Strings.LEVEL2_COLORING_MODE_TITLE), SortIndex = 20, SeparatorGroup = separatorGroupLevel2,
            });

            // Only the color items of the selected mode are visible: monochrome shows one color,
            // bichrome a buy and sell pair, and heatmap five stops.
            var relationMonochrome = new SettingItemRelationVisibility(Strings.LEVEL2_COLORING_MODE, l2Modes.First(entry => (int)entry.Value == (int)TradesOrderFlowLevel2ColoringMode.Monochrome));
            items.Add(new SettingItemColor(Strings.MONOCHROME_COLOR, this.MonochromeColor.Color)
            {
                Text = loc._(Strings.MONOCHROME_COLOR_TITLE), SortIndex = 30, SeparatorGroup = separatorGroupLevel2, Relation = relationMonochrome,
            });

            var relationBichrome = new SettingItemRelationVisibility(Strings.LEVEL2_COLORING_MODE, l2Modes.First(entry => (int)entry.Value == (int)TradesOrderFlowLevel2ColoringMode.Bichrome));
            items.Add(new SettingItemColor(Strings.BICHROME_BUY_COLOR, this.BichromeBuyColor.Color)
            {
                Text = loc._(Strings.BICHROME_BUY_COLOR_TITLE), SortIndex = 40, SeparatorGroup = separatorGroupLevel2, Relation = relationBichrome,
            });
            items.Add(new SettingItemColor(Strings.BICHROME_SELL_COLOR, this.BichromeSellColor.Color)
            {
                Text = loc._(Strings.BICHROME_SELL_COLOR_TITLE), SortIndex = 50, SeparatorGroup = separatorGroupLevel2, Relation = relationBichrome,
            });

            var relationHeatmap = new SettingItemRelationVisibility(Strings.LEVEL2_COLORING_MODE, l2Modes.First(entry => (int)entry.Value == (int)TradesOrderFlowLevel2ColoringMode.Heatmap));
            items.Add(new SettingItemColor(Strings.HEATMAP_COLOR1, this.HeatmapColor1)
            {
                Text = loc._(Strings.HEATMAP_COLOR1_TITLE), SortIndex = 60, SeparatorGroup = separatorGroupLevel2, Relation = relationHeatmap,
            });
            items.Add(new SettingItemColor(Strings.HEATMAP_COLOR2, this.HeatmapColor2)
            {
                Text = loc._(Strings.HEATMAP_COLOR2_TITLE), SortIndex = 70, SeparatorGroup = separatorGroupLevel2, Relation = relationHeatmap,
            });
            items.Add(new SettingItemColor(Strings.HEATMAP_COLOR3, this.HeatmapColor3)
            {
                Text = loc._(Strings.HEATMAP_COLOR3_TITLE), SortIndex = 80, SeparatorGroup = separatorGroupLevel2, Relation = relationHeatmap,
            });
            items.Add(new SettingItemColor(Strings.HEATMAP_COLOR4, this.HeatmapColor4)
            {
                Text = loc._(Strings.HEATMAP_COLOR4_TITLE), SortIndex = 90, SeparatorGroup = separatorGroupLevel2, Relation = relationHeatmap,
            });
            items.Add(new SettingItemColor(Strings.HEATMAP_COLOR5, this.HeatmapColor5)
            {
                Text = loc._(Strings.HEATMAP_COLOR5_TITLE), SortIndex = 100, SeparatorGroup = separatorGroupLevel2, Relation = relationHeatmap,
            });
            #endregion

            #region Trades Orderflow
            // Values are minutes, with 0 as the unlimited entry; the setter turns the chosen
            // number back into a TimeSpan with FromMinutes.
            var historyDepths = new List<SelectItem>
            {
                new SelectItem(loc._(Strings.HISTORY_DEPTH_UNLIMITED), 0),
                new SelectItem(loc._(Strings.HISTORY_DEPTH_1_HOUR), 60),
                new SelectItem(loc._(Strings.HISTORY_DEPTH_3_HOURS), 180),
                new SelectItem(loc._(Strings.HISTORY_DEPTH_6_HOURS), 360),
                new SelectItem(loc._(Strings.HISTORY_DEPTH_12_HOURS), 720),
                new SelectItem(loc._(Strings.HISTORY_DEPTH_1_DAY), 1440),
            };
            // The selected value is the raw minute count rather than an item looked up with
            // GetItemByValue, and the int cast truncates fractional minutes, so 90.5 becomes 90.
            items.Add(new SettingItemSelectorLocalized(Strings.HISTORY_DEPTH, (int)this.HistoryDepth.TotalMinutes, historyDepths)
            {
                Text = loc._(Strings.HISTORY_DEPTH_TITLE),
                SortIndex = 5, SeparatorGroup = separatorGroupTrades,
            });

            items.Add(new SettingItemInteger(Strings.MAX_POINT_COUNT, this.MaxPointCount)
            {
                Text = loc._(Strings.MAX_POINT_COUNT_TITLE),
                Minimum = 1000,
                Maximum = 1000000000,
                Increment = 1000,
                SortIndex = 10,
                SeparatorGroup = separatorGroupTrades,
            });

            items.Add(new SettingItemBoolean(Strings.SHOW_LAST_LINE, this.ShowLastLine)
            {
                Text = loc._(Strings.SHOW_LAST_LINE_TITLE),
                SortIndex = 20,
                SeparatorGroup = separatorGroupTrades,
            });
            var relationLastLine = new SettingItemRelationVisibility(Strings.SHOW_LAST_LINE, true);
            items.Add(new SettingItemColor(Strings.LAST_LINE_COLOR, this.LastLineColor.Color)
            {
                Text = loc._(Strings.LAST_LINE_COLOR_TITLE), SortIndex = 30, SeparatorGroup = separatorGroupTrades, Relation = relationLastLine,
            });

            // One counter runs across all three alerts: with n items per alert, the first alert
            // uses 110 to 109+n and the next starts at 110+n. Each item returned by an alert's
            // Settings has its SeparatorGroup and SortIndex overwritten, and the items are wrapped
            // in a group named DEPTH_ALERT plus the alert Id.
            var alertSortIndex = 110;
            foreach (var marketDepthAlert in this.MarketDepthAlerts)
            {
                var settingsDepth = new List<SettingItem>();
                foreach (var setting in marketDepthAlert.Settings)
                {
                    setting.SeparatorGroup = separatorGroupInterface;
                    setting.SortIndex = alertSortIndex++;
                    settingsDepth.Add(setting);
                }
                items.Add(new SettingItemGroup(Strings.DEPTH_ALERT + marketDepthAlert.Id, settingsDepth));
            }

            // Marker type labels come from each enum member's GetEnumMember text, and their values
            // are the enum cast to int.
            var markerTypes = new List<SelectItem>
            {
                new SelectItem(TradesMarkerType.Circle.GetEnumMember(), (int)TradesMarkerType.Circle),
                new SelectItem(TradesMarkerType.Rectangle.GetEnumMember(), (int)TradesMarkerType.Rectangle),
                new SelectItem(TradesMarkerType.Triangle.GetEnumMember(), (int)TradesMarkerType.Triangle),
            };
            items.Add(new SettingItemSelectorLocalized(Strings.TRADE_MARKER_TYPE, markerTypes.GetItemByValue((int)this.TradeMarkerType), markerTypes)
            {
                Text = loc._(Strings.TRADE_MARKER_TYPE_TITLE), SortIndex = 100, SeparatorGroup = separatorGroupLevel2,
            });

            // The literal values 0 and 1 must match TradesMarkerSizeType.Fixed and
            // DependsOnTradeSize, or the First lookups below throw.
            var relationMarkerSizeMode = new List<SelectItem>
            {
                new SelectItem(Strings.FIXED, 0),
                new SelectItem(Strings.DEPENDS_ON_TRADE_SIZE, 1),
             };
            items.Add(new SettingItemSelectorLocalized(Strings.TRADE_MARKER_SIZE_TYPE, relationMarkerSizeMode.GetItemByValue((int)this.TradeMarkerSizeType), relationMarkerSizeMode)
            {
                Text = loc._(Strings.TRADE_MARKER_SIZE_TYPE_TITLE), SortIndex = 103, SeparatorGroup = separatorGroupLevel2,
            });

            // Fixed mode shows the fixed marker size (5 to 100, stored in TradeMarkerFixedSize);
            // DependsOnTradeSize shows the scaling value (10 to 100, stored in TradeMarkerSize)
            // and the trades size mode selector.
            var relationFixed = new SettingItemRelationVisibility(Strings.TRADE_MARKER_SIZE_TYPE, relationMarkerSizeMode.First(entry => (int)entry.Value == (int)TradesMarkerSizeType.Fixed));
            items.Add(new SettingItemInteger(Strings.TRADE_MARKER_SIZE, this.TradeMarkerFixedSize)
            {
                Text = loc._(Strings.TRADE_MARKER_SIZE_TITLE), Minimum = 5, Maximum = 100, Increment = 1, SortIndex = 104, SeparatorGroup = separatorGroupLevel2, Relation = relationFixed,
            });

            var relationDependsOnTradeSize = new SettingItemRelationVisibility(Strings.TRADE_MARKER_SIZE_TYPE, relationMarkerSizeMode.First(entry => (int)entry.Value == (int)TradesMarkerSizeType.DependsOnTradeSize));
            items.Add(new SettingItemInteger(Strings.TRADE_MARKER_SCALING, this.TradeMarkerSize)
            {
                Text = loc._(Strings.TRADE_MARKER_SCALING_TITLE), Minimum = 10, Maximum = 100, Increment = 1, SortIndex = 105, SeparatorGroup = separatorGroupLevel2, Relation = relationDependsOnTradeSize,
            });

            var tradesSizeModeValue = new List<SelectItem>
            {
                new SelectItem(Strings.AUTO, (int)TradesOrderTalveZosSizeMode.Auto),
                new SelectItem(Strings.CUSTOM, (int)TradesOrderTalveZosSizeMode.Custom),
            };
            // The minimum trade size has no relation, so it is shown in every marker size mode.
            items.Add(new SettingItemDouble(Strings.TRADE_MIN_SIZE, this.MinimalTradeSize)
            {
                Text = loc._(Strings.TRADE_MIN_SIZE_TITLE),
                SortIndex = 105,
                Minimum = 0,
                Maximum = 1000000000000,
                Increment = 0.0000000001,
                DecimalPlaces = 10,
                SeparatorGroup = separatorGroupLevel2,
            });
            items.Add(new SettingItemSelectorLocalized(Strings.TRADES_SIZE_MODE, tradesSizeModeValue.GetItemByValue((int)this.TradesSizeMode), tradesSizeModeValue)
            {
                Text = loc._(Strings.TRADES_SIZE_MODE_TITLE), SortIndex = 106, SeparatorGroup = separatorGroupLevel2, Relation = relationDependsOnTradeSize,
            });

            // The custom maximum trade size is tied to the Custom entry of the trades size mode
            // selector.
            var relationCustom = new SettingItemRelationVisibility(Strings.TRADES_SIZE_MODE, tradesSizeModeValue.First(entry => (int)entry.Value == (int)TradesOrderTalveZosSizeMode.Custom));
            items.Add(
                new SettingItemDouble(Strings.TRADE_MAX_SIZE, this.CustomTradeSize)
                {
                    Text = loc._(Strings.TRADE_MAX_SIZE_TITLE),
                    SortIndex = 107,
                    Minimum = 0,
                    Maximum = 1000000000000,
                    Increment = 0.0000000001,
                    DecimalPlaces = 10,
                    SeparatorGroup = separatorGroupLevel2,
                    Relation = relationCustom,
                });

            // The 1 to 100 range keeps the alpha computed in UpdateTradesColors between 2 and 255.
            items.Add(new SettingItemInteger(Strings.TRADE_MARKER_OPACITY, this.TradeMarkerOpacity)
            {
                Text = loc._(Strings.TRADE_MARKER_OPACITY_TITLE), Minimum = 1, Maximum = 100, Increment = 1, SortIndex = 120, SeparatorGroup = separatorGroupLevel2,
            });

            // When a symbol is set, the None label is extended with the symbol's quote-based delta
            // description between TradesDeltaFrom and TradesDeltaInterval; without a symbol, the
            // label is the bare text.
            var deltaCalculator = this.CurrentSymbol != null ? Strings.TradesDeltaFrom + this.CurrentSymbol.GetDeltaCalculationTypeForQuotes().GetDescription() + Strings.TradesDeltaInterval : string.Empty;
            var tradeColoringSchemeTypes = new List<SelectItem>
            {
                new SelectItem(Strings.TradesColoringSchemeNothing + deltaCalculator, (int)TradesColoringSchemeType.None),
                new SelectItem(Strings.TradesColoringSchemeOwnAggressor, (int)TradesColoringSchemeType.AggressorFlag),
                new SelectItem(Strings.TradesColoringSchemeTickDirection, (int)TradesColoringSchemeType.TickDirection),
            };
            // Shows the stored choice, which may be None, rather than the resolved
            // TradeColoringSchemeType.
            items.Add(new SettingItemSelectorLocalized(Strings.TradeColoringScheme, tradeColoringSchemeTypes.GetItemByValue((int)this.TradeColoringSchemeTypeForSettings), tradeColoringSchemeTypes)
            {
                Text = loc._(Strings.TradeColoringSchemeTitle), SortIndex = 130, SeparatorGroup = separatorGroupLevel2,
            });

            // Each pair carries a fill and an edge color, and the editor may disable either one.
            // The setter maps Color1 to the fill resource and Color2 to the border resource.
            items.Add(new SettingItemPairColor(Strings.TRADE_BUY_COLOR, new PairColor(this.TradeBuyColor.Color, this.TradeBuyBorderColor.Color, Strings.FILL, Strings.EDGE))
            {
                Text = loc._(Strings.TRADE_BUY_COLOR_TITLE), SeparatorGroup = separatorGroupLevel2, SortIndex = 140, AllowDisableColor1 = true, AllowDisableColor2 = true,
            });
            items.Add(new SettingItemPairColor(Strings.TRADE_SELL_COLOR, new PairColor(this.TradeSellColor.Color, this.TradeSellBorderColor.Color, Strings.FILL, Strings.EDGE))
            {
                Text = loc._(Strings.TRADE_SELL_COLOR_TITLE), SeparatorGroup = separatorGroupLevel2, SortIndex = 150, AllowDisableColor1 = true, AllowDisableColor2 = true,
            });
            items.Add(new SettingItemPairColor(Strings.TRADE_NEUTRAL_COLOR, new PairColor(this.TradeNoneColor.Color, this.TradeNoneBorderColor.Color, Strings.FILL, Strings.EDGE))
            {
                Text = loc._(Strings.TRADE_NEUTRAL_COLOR_TITLE), SeparatorGroup = separatorGroupLevel2, SortIndex = 160, AllowDisableColor1 = true, AllowDisableColor2 = true,
            });
            #endregion

            return items;
        }

        set
        {
            // Two orders matter here. TradeMarkerOpacity is assigned before the trade pair colors,
            // so any pair colors present replace the fills with whatever alpha they carry. The
            // coloring scheme resolves None from the delta type of whichever symbol was assigned
            // to CurrentSymbol beforehand.
            this.ShowBidAskLine = value.GetValueOrDefault(this.ShowBidAskLine, Strings.SHOW_BID_ASK_LINE);
            this.ShowDomLevels = value.GetValueOrDefault(this.ShowDomLevels, Strings.SHOW_DOM_LEVELS);
            this.ExtendPriceLevels = value.GetValueOrDefault(this.ExtendPriceLevels, Strings.EXTEND_PRICE_LEVELS);
            this.ShowLastLine = value.GetValueOrDefault(this.ShowLastLine, Strings.SHOW_LAST_LINE);
            this.LastLineColor.Color = value.GetValueOrDefault(this.LastLineColor.Color, Strings.LAST_LINE_COLOR);
            this.BidLineColor.Color = value.GetValueOrDefault(this.BidLineColor.Color, Strings.BID_LINE_COLOR);
            this.AskLineColor.Color = value.GetValueOrDefault(this.AskLineColor.Color, Strings.ASK_LINE_COLOR);
            this.DomLevelsCount = value.GetValueOrDefault(this.DomLevelsCount, Strings.DOM_LEVELS_COUNT);
            // The opacity setter reapplies alpha to the current fills at once, before the stored
            // pair colors further down are read.
            this.TradeMarkerOpacity = value.GetValueOrDefault(this.TradeMarkerOpacity, Strings.TRADE_MARKER_OPACITY);
            this.TradeMarkerFixedSize = value.GetValueOrDefault(this.TradeMarkerFixedSize, Strings.TRADE_MARKER_SIZE);
            this.TradeMarkerSize = value.GetValueOrDefault(this.TradeMarkerSize, Strings.TRADE_MARKER_SCALING);
            this.DomLevelsContrast = value.GetValueOrDefault(this.DomLevelsContrast, Strings.DOM_LEVELS_CONTRAST);

            this.TradesSizeMode = value.GetValueOrDefault(this.TradesSizeMode, Strings.TRADES_SIZE_MODE);
            this.TradeMarkerType = value.GetValueOrDefault(this.TradeMarkerType, Strings.TRADE_MARKER_TYPE);
            this.TradeMarkerSizeType = value.GetValueOrDefault(this.TradeMarkerSizeType, Strings.TRADE_MARKER_SIZE_TYPE);

            this.CustomTradeSize = value.GetValueOrDefault(this.CustomTradeSize, Strings.TRADE_MAX_SIZE);
            this.MinimalTradeSize = value.GetValueOrDefault(this.MinimalTradeSize, Strings.TRADE_MIN_SIZE);
            // Selector values are read as int and cast, matching the int values given to the
            // SelectItem entries in the getter; an int with no matching enum member still casts
            // without error.
            this.Level2SizeMode = (Level2OrderFlowSizeMode)value.GetValueOrDefault((int)this.Level2SizeMode, Strings.LEVEL2_SIZE_MODE);
            this.CustomLevel2MinSize = value.GetValueOrDefault(this.CustomLevel2MinSize, Strings.LEVEL2_ORDERS_MIN_SIZE);
            this.CustomLevel2MaxSize = value.GetValueOrDefault(this.CustomLevel2MaxSize, Strings.LEVEL2_ORDERS_MAX_SIZE);

            this.Level2UpperCutOff = value.GetValueOrDefault(this.Level2UpperCutOff, Strings.UPPER_CUTOFF);
            this.Level2LowerCutOff = value.GetValueOrDefault(this.Level2LowerCutOff, Strings.LOWER_CUTOFF);
            this.Level2ColoringMode = (TradesOrderFlowLevel2ColoringMode)value.GetValueOrDefault((int)this.Level2ColoringMode, Strings.LEVEL2_COLORING_MODE);

            // Stored minutes go back through TimeSpan.FromMinutes, so 0 gives TimeSpan.Zero and
            // 180 gives three hours.
            this.HistoryDepth = TimeSpan.FromMinutes(value.GetValueOrDefault((int)this.HistoryDepth.TotalMinutes, Strings.HISTORY_DEPTH));
            this.MaxPointCount = value.GetValueOrDefault(this.MaxPointCount, Strings.MAX_POINT_COUNT);
            // Assigned through the property so that None is resolved against deltaCalculationType
            // right away.
            this.TradeColoringSchemeTypeForSettings = (TradesColoringSchemeType)value.GetValueOrDefault((int)this.TradeColoringSchemeTypeForSettings, Strings.TradeColoringScheme);

            // Pair colors are read with TryGetValue, so a missing key leaves both the fill and the
            // border unchanged; one out variable is reused for all three pairs.
            if (value.TryGetValue(Strings.TRADE_BUY_COLOR, out PairColor paircolor))
            {
                this.TradeBuyColor.Color = paircolor.Color1;
                this.TradeBuyBorderColor.Color = paircolor.Color2;
            }
            if (value.TryGetValue(Strings.TRADE_SELL_COLOR, out paircolor))
            {
                this.TradeSellColor.Color = paircolor.Color1;
                this.TradeSellBorderColor.Color = paircolor.Color2;
            }
            if (value.TryGetValue(Strings.TRADE_NEUTRAL_COLOR, out paircolor))
            {
                this.TradeNoneColor.Color = paircolor.Color1;
                this.TradeNoneBorderColor.Color = paircolor.Color2;
            }

            this.MonochromeColor.Color = value.GetValueOrDefault(this.MonochromeColor.Color, Strings.MONOCHROME_COLOR);
            this.BichromeBuyColor.Color = value.GetValueOrDefault(this.BichromeBuyColor.Color, Strings.BICHROME_BUY_COLOR);
            this.BichromeSellColor.Color = value.GetValueOrDefault(this.BichromeSellColor.Color, Strings.BICHROME_SELL_COLOR);

            // Heatmap colors loaded here last only until the next ThemeChanged call, which
            // overwrites them from the theme.
            this.HeatmapColor1 = value.GetValueOrDefault(this.HeatmapColor1, Strings.HEATMAP_COLOR1);
            this.HeatmapColor2 = value.GetValueOrDefault(this.HeatmapColor2, Strings.HEATMAP_COLOR2);
            this.HeatmapColor3 = value.GetValueOrDefault(this.HeatmapColor3, Strings.HEATMAP_COLOR3);
            this.HeatmapColor4 = value.GetValueOrDefault(this.HeatmapColor4, Strings.HEATMAP_COLOR4);
            this.HeatmapColor5 = value.GetValueOrDefault(this.HeatmapColor5, Strings.HEATMAP_COLOR5);

            // Alert groups are looked up through SettingsHolder as plain SettingItem entries so
            // the group's nested list can be taken from its Value.
            var tmpSettings = new SettingsHolder(value);

            // An entry is applied only if it exists and is a SettingItemGroup. Its Value is cast
            // to IList<SettingItem>, which throws InvalidCastException for any other non-null
            // type, and then replaces that alert's settings.
            if (tmpSettings.TryGetValue(Strings.DEPTH_ALERT + this.marketDepthAlert1.Id, out SettingItem? alert))
            {
                if (alert is SettingItemGroup alertGroup)
                {
                    this.marketDepthAlert1.Settings = (IList<SettingItem>)alertGroup.Value;
                }
            }
            if (tmpSettings.TryGetValue(Strings.DEPTH_ALERT + this.marketDepthAlert2.Id, out alert))
            {
                if (alert is SettingItemGroup alertGroup)
                {
                    this.marketDepthAlert2.Settings = (IList<SettingItem>)alertGroup.Value;
                }
            }
            if (tmpSettings.TryGetValue(Strings.DEPTH_ALERT + this.marketDepthAlert3.Id, out alert))
            {
                if (alert is SettingItemGroup alertGroup)
                {
                    this.marketDepthAlert3.Settings = (IList<SettingItem>)alertGroup.Value;
                }
            }
        }
    }
}
