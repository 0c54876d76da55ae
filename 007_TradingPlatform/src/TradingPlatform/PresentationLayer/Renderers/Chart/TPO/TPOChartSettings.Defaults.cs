/*
 * Holds the default values of the TPO chart settings and applies theme colors to them. Field
 * initializers set the starting mode, period, line style, width and percentage values, and create
 * one empty ColorResource for each color slot. The constructor sets up the history range and the
 * volume profile settings, then calls OnThemeChanged as its last step, so every themed slot gets a
 * color from the current theme. Later theme switches call OnThemeChanged again, which writes new
 * colors into the same resource objects. Listeners hear about setting edits through
 * OnSettingChanged, which CallOnSettingChanged raises.
 */
#nullable enable
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO;
public partial class TPOChartSettings : ICustomizable, IThemeChanged
{
    /// <summary>
    /// Custom add and remove accessors that pass each subscription straight through to the
    /// settingsChanged delegate, so subscribers and the raising code share that one delegate.
    /// </summary>
    public event Action<TPOChartSettingsChangesType>? OnSettingChanged
    {
        add => settingsChanged += value;
        remove => settingsChanged -= value;
    }
    /// <summary>
    /// Raises the settings-changed event with the given change kind. The call runs synchronously on
    /// the caller's thread, and when no one has subscribed the null-conditional call does nothing.
    /// </summary>
    public void CallOnSettingChanged(TPOChartSettingsChangesType changesType)
    {
        settingsChanged?.Invoke(changesType);
    }

    /// <summary>
    /// The int value is paired with the BasePeriod unit on the next line. By default that is 30
    /// with Minute, and below it 1 with Day for the profile period.
    /// </summary>
    int buildFromPeriodValue = 30;
    public BasePeriod BuildFromPeriod = BasePeriod.Minute;
    int profilePeriodValue = 1;
    public BasePeriod ProfilePeriod = BasePeriod.Day;
    /// <summary>
    /// Row height counted in ticks. The default of 1 gives one row per tick.
    /// </summary>
    int rowSizeInTicks = 1;

    /// <summary>
    /// Letters and the bar column are both shown by default. The four showBar colors below are
    /// filled in by OnThemeChanged, not here.
    /// </summary>
    bool showLetters = true;
    bool showBar = true;
    ColorResource showBarBarUpColor = new ColorResource();
    ColorResource showBarBarDownColor = new ColorResource();
    ColorResource showBarBarUpBorderColor = new ColorResource();
    ColorResource showBarBarDownBorderColor = new ColorResource();

    /// <summary>
    /// Heat map coloring and box display are the initial modes. Both are enums, so only their named
    /// values can be set.
    /// </summary>
    TPOChartColoringMode coloringMode = TPOChartColoringMode.HeatMap;

    TPOChartDisplayStyle displayStyle = TPOChartDisplayStyle.Boxes;

    /// <summary>
    /// Padding around each letter, kept as a plain int. Nothing here checks its range.
    /// </summary>
    int letterPadding = 5;

    int profileFrameLineWidth = 1;
    LineStyle profileFrameLineStyle = LineStyle.Solid;
    int splitLineWidth = 1;
    LineStyle splitLineStyle = LineStyle.Solid;

    /// <summary>
    /// The value area is shown by default.
    /// </summary>
    bool showValueArea = true;
    /// <summary>
    /// Stored as a fraction, not a whole percent. 0.7 means 70%.
    /// </summary>
    double valueAreaPercent = 0.7;
    /// <summary>
    /// Out-of-value-area rows are shadowed by default. The two custom colors below are used only
    /// under other modes, but OnThemeChanged still sets them on every theme switch.
    /// </summary>
    TPOOutOfValueAreaColoringMode outOfValueAreaColoringMode = TPOOutOfValueAreaColoringMode.Shadow;
    ColorResource outOfValueAreaCustomBackColor = new ColorResource();
    ColorResource outOfValueAreaCustomTextColor = new ColorResource();
    /// <summary>
    /// A single color resource shared by the VAH and VAL lines. They also share one line style and
    /// one width.
    /// </summary>
    ColorResource vahValColor = new ColorResource();

    LineStyle vahValLineStyle = LineStyle.Solid;
    int vahValLineWidth = 1;
    ColorResource singlesColor = new ColorResource();

    LineStyle singlesLineStyle = LineStyle.Solid;
    int singlesLineWidth = 1;
    /// <summary>
    /// The final POC is the default type. There is a general POC color and also separate colors for
    /// the final and migrating POC, each set from the theme.
    /// </summary>
    TPOChartPOCType pocType = TPOChartPOCType.Final;
    ColorResource pocColor = new ColorResource();
    ColorResource pocFinalColor = new ColorResource();
    ColorResource pocMigratingColor = new ColorResource();

    LineStyle pocLineStyle = LineStyle.Solid;
    int pocLineWidth = 1;

    /// <summary>
    /// Settings for the midpoint line and for the volume analysis POC and value-area lines. All
    /// start solid, one unit wide, with colors filled in on a theme switch.
    /// </summary>
    bool showMidPoint = true;
    ColorResource midPointColor = new ColorResource();
    ColorResource extendMidPointColor = new ColorResource();
    LineStyle midPointLineStyle = LineStyle.Solid;
    int midPointLineWidth = 1;
    ColorResource volumeAnalysisPocLineColor = new ColorResource();
    LineStyle volumeAnalysisPocLineStyle = LineStyle.Solid;
    int volumeAnalysisPocLineWidth = 1;
    ColorResource volumeAnalysisValueAreaLineColor = new ColorResource();
    LineStyle volumeAnalysisValueAreaLineStyle = LineStyle.Solid;
    int volumeAnalysisValueAreaLineWidth = 1;

    /// <summary>
    /// Initial balance and its extensions are shown by default.
    /// </summary>
    bool showInitialBalance = true;
    bool showInitialBalanceExtensions = true;
    /// <summary>
    /// The initial balance period defaults to 1 paired with BasePeriod.Hour, using the same
    /// value-and-unit pairing as the build-from and profile periods.
    /// </summary>
    int initialBalancePeriodValue = 1;
    BasePeriod initialBalanceBasePeriod = BasePeriod.Hour;
    ColorResource initialBalanceHighLineColor = new ColorResource();
    LineStyle initialBalanceHighLineStyle = LineStyle.Solid;
    int initialBalanceHighLineWidth = 1;
    ColorResource initialBalanceLowLineColor = new ColorResource();
    LineStyle initialBalanceLowLineStyle = LineStyle.Solid;
    int initialBalanceLowLineWidth = 1;
    ColorResource initialBalanceMidLineColor = new ColorResource();
    LineStyle initialBalanceMidLineStyle = LineStyle.Dash;
    int initialBalanceMidLineWidth = 1;
    /// <summary>
    /// The four extension levels default to ascending percentages: 50, 100, 200 and 300. Each level
    /// has its own upper and bottom line color, style and width. Only the mid line starts dashed;
    /// every other initial balance line starts solid.
    /// </summary>
    int initialBalanceExtension1Percent = 50;
    ColorResource initialBalanceExtension1UpperLineColor = new ColorResource();
    LineStyle initialBalanceExtension1UpperLineStyle = LineStyle.Solid;
    int initialBalanceExtension1UpperLineWidth = 1;
    ColorResource initialBalanceExtension1BottomLineColor = new ColorResource();
    LineStyle initialBalanceExtension1BottomLineStyle = LineStyle.Solid;
    int initialBalanceExtension1BottomLineWidth = 1;
    int initialBalanceExtension2Percent = 100;
    ColorResource initialBalanceExtension2UpperLineColor = new ColorResource();
    LineStyle initialBalanceExtension2UpperLineStyle = LineStyle.Solid;
    int initialBalanceExtension2UpperLineWidth = 1;
    ColorResource initialBalanceExtension2BottomLineColor = new ColorResource();
    LineStyle initialBalanceExtension2BottomLineStyle = LineStyle.Solid;
    int initialBalanceExtension2BottomLineWidth = 1;
    int initialBalanceExtension3Percent = 200;
    ColorResource initialBalanceExtension3UpperLineColor = new ColorResource();
    LineStyle initialBalanceExtension3UpperLineStyle = LineStyle.Solid;
    int initialBalanceExtension3UpperLineWidth = 1;
    ColorResource initialBalanceExtension3BottomLineColor = new ColorResource();
    LineStyle initialBalanceExtension3BottomLineStyle = LineStyle.Solid;
    int initialBalanceExtension3BottomLineWidth = 1;
    int initialBalanceExtension4Percent = 300;
    ColorResource initialBalanceExtension4UpperLineColor = new ColorResource();
    LineStyle initialBalanceExtension4UpperLineStyle = LineStyle.Solid;
    int initialBalanceExtension4UpperLineWidth = 1;
    ColorResource initialBalanceExtension4BottomLineColor = new ColorResource();
    LineStyle initialBalanceExtension4BottomLineStyle = LineStyle.Solid;
    int initialBalanceExtension4BottomLineWidth = 1;

    /// <summary>
    /// The open and close markers are both shown and drawn outside by default. Their fill and
    /// extension colors are fixed to white in OnThemeChanged, so they do not follow the theme.
    /// </summary>
    bool showOpenMarker = true;
    ColorResource openMarkerColor = new ColorResource();
    ColorResource openMarkerBorderColor = new ColorResource();
    TPOChartMarkerType openMarkerType = TPOChartMarkerType.MarkerOutside;
    ColorResource extendOpenMarkersColor = new ColorResource();
    LineStyle extendOpenMarkersLineStyle = LineStyle.Solid;
    int extendOpenMarkersLineWidth = 1;

    bool showCloseMarker = true;
    ColorResource closeMarkerColor = new ColorResource();
    ColorResource closeMarkerBorderColor = new ColorResource();
    TPOChartMarkerType closeMarkerType = TPOChartMarkerType.MarkerOutside;
    ColorResource extendCloseMarkersColor = new ColorResource();
    LineStyle extendCloseMarkersLineStyle = LineStyle.Solid;
    int extendCloseMarkersLineWidth = 1;

    /// <summary>
    /// Colors for the per-bar open, close and half-back markers. The fills are set to white and the
    /// borders to the theme's secondary back color.
    /// </summary>
    ColorResource eachBarMarkerOpenColor = new ColorResource();
    ColorResource eachBarMarkerCloseColor = new ColorResource();
    ColorResource eachBarMarkerHalfBackColor = new ColorResource();
    ColorResource eachBarMarkerOpenBorderColor = new ColorResource();
    ColorResource eachBarMarkerCloseBorderColor = new ColorResource();
    ColorResource eachBarMarkerHalfBackBorderColor = new ColorResource();

    /// <summary>
    /// Letter size defaults to 30. The color resources after it cover the letter, bar, volume,
    /// delta, single-profile, initial-balance, hover and invalid-profile coloring modes, and all of
    /// them start empty until OnThemeChanged runs.
    /// </summary>
    int letterSize = 30;
    ColorResource letterBorderColor = new ColorResource();
    ColorResource letterTextBrush = new ColorResource();
    ColorResource barUpColor = new ColorResource();
    ColorResource barDownColor = new ColorResource();
    ColorResource barNoneColor = new ColorResource();
    ColorResource barUpTextColor = new ColorResource();
    ColorResource barDownTextColor = new ColorResource();
    ColorResource barNoneTextColor = new ColorResource();
    ColorResource volumeNotLoadedColor = new ColorResource();
    ColorResource volumeColor = new ColorResource();
    ColorResource volumeTextColor = new ColorResource();
    ColorResource heatmapTextColor = new ColorResource();
    ColorResource deltaUpColor = new ColorResource();
    ColorResource deltaDownColor = new ColorResource();
    ColorResource deltaNoneColor = new ColorResource();
    ColorResource deltaUpTextColor = new ColorResource();
    ColorResource deltaDownTextColor = new ColorResource();
    ColorResource deltaNoneTextColor = new ColorResource();
    ColorResource singleProfileColor = new ColorResource();
    ColorResource singleProfileTextColor = new ColorResource();
    ColorResource initialBalanceColor = new ColorResource();
    ColorResource initialBalanceBorderColor = new ColorResource();
    ColorResource letterHoveredBackgroundColor = new ColorResource();
    ColorResource invalidProfileColor = new ColorResource();
    ColorResource invalidProfileTextColor = new ColorResource();

    /// <summary>
    /// A 7-pixel regular font. Its size is given in pixels, not points, so it does not scale with
    /// screen DPI.
    /// </summary>
    Font font = new Font(g.qf.낒넏(), 7, FontStyle.Regular, GraphicsUnit.Pixel);
    /// <summary>
    /// Back and fore colors for the profile row count label. Both are set in OnThemeChanged.
    /// </summary>
    ColorResource profileRowCountBackColor = new ColorResource();

    ColorResource profileRowCountForeColor = new ColorResource();

    /// <summary>
    /// The steps run in this order: set the history range and volume profile settings, build the
    /// footprint from those settings, then apply theme colors. OnThemeChanged relies on
    /// VolumeProfileContentSettings already existing for its first call.
    /// </summary>
    public TPOChartSettings()
    {
        // The default history range is a 10-day period.
        HistoryRange = new DateTimeRange(new Period(BasePeriod.Day, 10));
        ProfileRowTextAligment = NativeAlignment.Right;
        // The volume profile part of the chart starts as a histogram on the right, with the value
        // area drawn as an area only. Labels go inside and on the left, values are right-aligned,
        // and no side line is drawn.
        VolumeProfileContentSettings = new VolumeProfileContentSettings(1);
        VolumeProfileContentSettings.ValueAreaView = VolumeProfileValueAreaView.AreaOnly;
        VolumeProfileContentSettings.LabelToBarPosition = LabelToBarPosition.Inside;
        VolumeProfileContentSettings.LabelPosition = LabelPosition.Left;
        VolumeProfileContentSettings.Position = HistogramPosition.Right;
        VolumeProfileContentSettings.VisualizationMode = VolumeProfileVisualizationMode.Histogram;
        VolumeProfileContentSettings.ValueAligment = NativeAlignment.Right;
        VolumeProfileContentSettings.ShowSideLine = false;
        // The total font is built at size 10 with the default unit of the Font constructor, unlike
        // the pixel-sized letter font above.
        VolumeProfileContentSettings.TotalFont = new Font(g.qf.낭냁(), 10);
        // Attaches ThemeChanged to the content settings' EnableChanged event. This subscription is
        // made once per settings object.
        VolumeProfileContentSettings.EnableChanged += ThemeChanged;
        // The footprint is built from an array that holds just this one content settings object.
        VolumeProfileFootprint = new VolumeProfileFootprint(new[] { VolumeProfileContentSettings });
        // Called last so that every color resource created by the field initializers holds a theme
        // color before the object is used.
        OnThemeChanged();
    }

    /// <summary>
    /// Sets the theme colors of every color slot and also forwards the theme change to the volume
    /// profile settings. It writes into each resource's Color rather than replacing the resource,
    /// so code holding a resource sees the new color. Calling it more than once just writes the
    /// current theme's colors again.
    /// </summary>
    public void OnThemeChanged()
    {
        // Null-conditional, so the call is skipped if VolumeProfileContentSettings has not been
        // set.
        VolumeProfileContentSettings?.OnThemeChanged();
        // The letter border and text both use the secondary back color, so letters appear cut out
        // of their colored cells.
        LetterBorderColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        LetterTextBrush.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        LetterHoveredBackgroundColor.Color = Application.Instance.Themes.SelectedTheme.AccentHoverColor;

        SingleProfileColor.Color = Application.Instance.Themes.SelectedTheme.AccentHoverColor;

        SingleProfileTextColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        BarUpColor.Color = Application.Instance.Themes.SelectedTheme.BuyColor;

        BarDownColor.Color = Application.Instance.Themes.SelectedTheme.SellColor;

        BarNoneColor.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

        BarUpTextColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        BarDownTextColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        BarNoneTextColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        ShowBarBarUpColor.Color = Application.Instance.Themes.SelectedTheme.BuyColor;

        ShowBarBarDownColor.Color = Application.Instance.Themes.SelectedTheme.SellColor;
        // Color.Empty keeps the show-bar borders independent of the theme.
        ShowBarBarUpBorderColor.Color = Color.Empty;
        ShowBarBarDownBorderColor.Color = Color.Empty;

        // The POC, migrating POC, singles and volume-analysis lines all use the theme's active
        // text color.
        POCColor.Color = Application.Instance.Themes.SelectedTheme.ActiveTextColor;

        POCFinalColor.Color = Application.Instance.Themes.SelectedTheme.ActiveTextColor;

        POCMigratingColor.Color = Application.Instance.Themes.SelectedTheme.ActiveTextColor;

        MidPointColor.Color = Application.Instance.Themes.SelectedTheme.Link1Color;

        ExtendMidPointColor.Color = Application.Instance.Themes.SelectedTheme.Link1Color;

        // The initial balance fill and all of its high, low, mid and extension lines share the
        // theme's Link5Color. Its border uses the secondary back color.
        InitialBalanceColor.Color = Application.Instance.Themes.SelectedTheme.Link5Color;

        InitialBalanceBorderColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        InitialBalanceHighLineColor.Color = Application.Instance.Themes.SelectedTheme.Link5Color;

        InitialBalanceLowLineColor.Color = Application.Instance.Themes.SelectedTheme.Link5Color;

        InitialBalanceMidLineColor.Color = Application.Instance.Themes.SelectedTheme.Link5Color;

        InitialBalanceExtension1UpperLineColor.Color = Application.Instance.Themes.SelectedTheme.Link5Color;

        InitialBalanceExtension1BottomLineColor.Color = Application.Instance.Themes.SelectedTheme.Link5Color;

        InitialBalanceExtension2UpperLineColor.Color = Application.Instance.Themes.SelectedTheme.Link5Color;

        InitialBalanceExtension2BottomLineColor.Color = Application.Instance.Themes.SelectedTheme.Link5Color;

        InitialBalanceExtension3UpperLineColor.Color = Application.Instance.Themes.SelectedTheme.Link5Color;

        InitialBalanceExtension3BottomLineColor.Color = Application.Instance.Themes.SelectedTheme.Link5Color;

        InitialBalanceExtension4UpperLineColor.Color = Application.Instance.Themes.SelectedTheme.Link5Color;

        InitialBalanceExtension4BottomLineColor.Color = Application.Instance.Themes.SelectedTheme.Link5Color;

        // Singles use the active text color, the same as the POC lines above.
        SinglesColor.Color = Application.Instance.Themes.SelectedTheme.ActiveTextColor;

        VolumeNotLoadedColor.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

        VolumeColor.Color = Application.Instance.Themes.SelectedTheme.AccentColor;

        VolumeTextColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        HeatmapTextColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        DeltaUpColor.Color = Application.Instance.Themes.SelectedTheme.SuccessColor;

        DeltaDownColor.Color = Application.Instance.Themes.SelectedTheme.DangerColor;

        DeltaNoneColor.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

        DeltaUpTextColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        DeltaDownTextColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        DeltaNoneTextColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        // An alpha of 50 out of 255, about 20% opacity, keeps the invalid-profile tint faint over
        // the chart.
        InvalidProfileColor.Color = Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.DangerColor);

        InvalidProfileTextColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;

        // Fixed white in every theme, like the other marker fills below. Only the marker borders
        // follow the theme.
        OpenMarkerColor.Color = Color.White;

        OpenMarkerBorderColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        ExtendOpenMarkersColor.Color = Color.White;

        CloseMarkerColor.Color = Color.White;

        CloseMarkerBorderColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        ExtendCloseMarkersColor.Color = Color.White;

        EachBarMarkerOpenColor.Color = Color.White;

        EachBarMarkerCloseColor.Color = Color.White;

        EachBarMarkerHalfBackColor.Color = Color.White;

        // The marker borders use the secondary back color, matching the letter borders.
        EachBarMarkerOpenBorderColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        EachBarMarkerCloseBorderColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        EachBarMarkerHalfBackBorderColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        VAHVALColor.Color = Application.Instance.Themes.SelectedTheme.AccentColor;

        // An alpha of 127 out of 255 makes the row count background about 50% see-through over the
        // primary back color.
        ProfileRowCountBackColor.Color = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.PrimaryBackColor);

        ProfileRowCountForeColor.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

        OutOfValueAreaCustomBackColor.Color = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;

        OutOfValueAreaCustomTextColor.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

        VolumeAnalysisPOCLineColor.Color = Application.Instance.Themes.SelectedTheme.ActiveTextColor;

        VolumeAnalysisValueAreaLineColor.Color = Application.Instance.Themes.SelectedTheme.ActiveTextColor;

        // The hovered and selected frame colors are assigned directly rather than through a
        // resource's Color property. The hover state uses the accent color and the selected state
        // uses the accent hover color.
        ProfileFrameColorHovered = Application.Instance.Themes.SelectedTheme.AccentColor;
        ProfileFrameColorSelected = Application.Instance.Themes.SelectedTheme.AccentHoverColor;
    }

    /// <summary>
    /// The setter replaces the whole resource object. The next OnThemeChanged call then writes into
    /// the new instance, and any old reference keeps its last color.
    /// </summary>
    public ColorResource LetterBorderColor
    {
        get => letterBorderColor; 
        set => letterBorderColor = value;
    }

    public ColorResource LetterTextBrush
    {
        get => letterTextBrush; 
        set => letterTextBrush = value;
    }

    /// <summary>
    /// The bar up and down colors follow the theme's buy and sell colors, set in OnThemeChanged.
    /// Replacing them through these setters has the same effect as for the letter colors above.
    /// </summary>
    public ColorResource BarUpColor
    {
        get => barUpColor; 
        set => barUpColor = value;
    }

    public ColorResource BarDownColor
    {
        get => barDownColor; 
        set => barDownColor = value;
    }
}
