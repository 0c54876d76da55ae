/*
 * Renders the profiles held in the chart's TPOChartCasheItem, and turns mouse, button and menu
 * input into changes of profile state, merges, splits and POC rays. Draw runs three passes over
 * the same left-to-right layout: translucent POC ray bands, then horizontal level lines held in a
 * keyed dictionary until a later profile ends them, then each profile's letters or boxes with its
 * volume profile, markers and frame. GetColors picks every cell's brushes by layering overrides in
 * a fixed order. Draw leaves behind the displayed rectangles, the hovered profile and the hovered
 * bar index, which the mouse and menu handlers read on later events; many of those handlers change
 * profiles and then call RedrawBuffer.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using CoreMath = TradingPlatform.BusinessLayer.Utils.CoreMath;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

/// <summary>
/// <para>The renderer draws on the chart the built model of the TPO profiles.</para>
/// Note, that you must use this renderer with the <see cref="TPOChart"/>.
/// </summary>
/// <tags>TPO</tags>
public class TPOChartRenderer : ChartBaseRenderer
{
    #region Properties
    /// <summary>
    /// Backing field for the settings that every drawing step reads. Draw, GetColors and the marker
    /// helpers read it on each call rather than caching values, so a new settings object takes
    /// effect on the next redraw.
    /// </summary>
    TPOChartSettings _tpoChartSettings;
    /// <summary>
    /// TPO settings.
    /// </summary>
    public TPOChartSettings TPOChartSettings
    {
        get => _tpoChartSettings;
        set
        {
            _tpoChartSettings = value;
        }
    }

    /// <summary>
    /// Written only at the end of a Draw that completes, from the last drawn profile whose cells
    /// contain the cursor, or null when none do. The context menu, merge, split, undo and state
    /// actions all act on this profile, so they follow the most recent successful frame.
    /// </summary>
    TPOChartItem _hoveredProfile;
    /// <summary>
    /// The <see cref="TPOChartItem"/> object, which the mouse pointer is hovering over.
    /// </summary>
    public TPOChartItem HoveredProfile
    {
        get => _hoveredProfile;
        private set => _hoveredProfile = value;
    }

    /// <summary>
    /// Set together with the hovered profile at the end of Draw: the history index of the first
    /// cell under the cursor, or -1 when nothing is hovered. SplitByBar and the Split Left/Right
    /// menu items pass it to the cache item.
    /// </summary>
    int _currentHoveredBarIndex;
    /// <summary>
    /// An index of the <see cref="IHistoryItem"/> under the mouse pointer.
    /// </summary>
    private int CurrentHoveredBarIndex
    {
        get => _currentHoveredBarIndex;
        set => _currentHoveredBarIndex = value;
    }

    /// <summary>
    /// Rebuilt as a new dictionary on every completed Draw and swapped in at the end, keyed by each
    /// drawn profile's LeftTime. Only profiles that reach DrawProfileBorders are recorded, so
    /// profiles that are off screen or overloaded cannot be hit by GetProfile(Point).
    /// </summary>
    internal Dictionary<DateTime, TPOChartRendereDisplayedProfile> DisplayedProfiles { get; private set; } = new();

    /// <summary>
    /// DateTime.MinValue means no profile is selected; otherwise it holds the LeftTime of the
    /// selected profile. ProcessMouseDown sets it, and DrawProfileBorders draws the buttons and the
    /// selected frame only for the profile whose LeftTime matches.
    /// </summary>
    DateTime _selectedProfileDateTime = DateTime.MinValue;

    /// <summary>
    /// A <see cref="TPOChart"/> object, on which the TPO profiles are constructed. 
    /// </summary>
    private readonly TPOChart _chart;

    /// <summary>
    /// Volume profile renderer, which will be used to draw a volume split of TPO profiles
    /// </summary>
    private readonly VolumeProfileRenderer _vpRenderer = new VolumeProfileRenderer();

    /// <summary>
    /// Split button shown under the selected profile; its menu lists the four display states for
    /// that profile.
    /// </summary>
    private readonly MenuSplitButton MergeButtons;
    /// <summary>
    /// Toggle button shown beside the split button; drawn as active when the selected profile has
    /// its POC ray on.
    /// </summary>
    private readonly MenuButton HmButtons;

    #endregion Properties

    /// <summary>
    /// Initializes a new instance of the <see cref="TPOChartRenderer"/> class.
    /// </summary>
    /// <param name="chart"> A <see cref="TPOChart"/> object, on which the TPO profiles are constructed. </param>
    /// <param name="tpoChartSettings">
    /// TPO chart settings, which define an appearance of displayed TPO profiles.
    /// Specified settings override the ones defined with the <see cref="TPOChart"/> object.
    /// </param> 
    public TPOChartRenderer(TPOChart chart, TPOChartSettings tpoChartSettings)
    {
        this.TPOChartSettings = tpoChartSettings;
        this._chart = chart;
        // GetActionItems is given GetMergeMenuItems, which rebuilds its items from the currently
        // selected profile on each call, so the checked state and the captured profile match the
        // selection at the time the menu is requested.
        MergeButtons = new MenuSplitButton
        {
            GetActionItems = GetMergeMenuItems
        };
        HmButtons = new MenuButton();
        // A click runs TogglePOC(MenuButton): with Shift held it switches rays for all profiles,
        // otherwise for the selected profile, or the hovered one when none is selected.
        HmButtons.AddClickHandler(new Action<MenuButton>(TogglePOC));
    }

    /// <summary>
    /// Draws the model of TPO profiles on the chart.
    /// </summary> 
    /// <param name="gr"> A target graphics object. </param>
    /// <param name="window"> A chart window, on which the object should be drawn. </param> 
    /// <param name="windowsContainer"> A container with chart windows. </param>    
    /// <param name="advParams">Additional parameters.</param>    
    public override void Draw(System.Drawing.Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
    {
        base.Draw(gr, window, windowsContainer, advParams);

        // Each missing piece of the chain (parameters, chart, main series, screen data) returns
        // before anything is drawn, and then the hover state and displayed rectangles keep their
        // values from the previous frame.
        ChartRendererDrawingAdvancedParams p = advParams as ChartRendererDrawingAdvancedParams;
        if (p == null)
            return;
        if (p.EvnorixChart == null)
            return;
        if (p.EvnorixChart.MainCashItemSeries == null)
            return;
        if (p.EvnorixChart.MainCashItemSeries.ChartScreenData == null)
            return;

        // The caller's clip is saved here and restored in the finally block, so painting is
        // clipped to the window client area only for this renderer.
        var clip = gr.ClipBounds;

        try
        {
            var cacheData = p.EvnorixChart.MainCashItemSeries.ChartScreenData;
            var clientRectangle = window.ClientRectangle;
            gr.SetClip(clientRectangle);

            // Cell sizes for one letter. xScale is the rounded horizontal bar step. scaleHeight
            // comes from the TPO window for that width and the vertical scale. halfScaleHeight
            // centres a cell on its price y; Math.Round rounds halves to even, so 15 gives 8 and
            // 13 gives 6.
            int xScale = (int)Math.Round(window.XScale);
            int scaleHeight = ((TPOChartChartWindow)window).CalculateSquareHeight(xScale, window.YScale);
            int halfScaleHeight = (int)Math.Round(scaleHeight / 2.0);

            // The window's cast to TPOChartChartWindow above and this cast to TPOChartCasheItem
            // both require the TPO types; any cast failure is caught and logged by the outer
            // catch.
            var cache = (TPOChartCasheItem)p.EvnorixChart.MainCashItemSeries.CashItem;
            var historicalData = cache.historicalData;

            TPOChartItem hoveredProfile = null;
            int hoveredBarIndex = -1;

            // Initial balance window length in ticks; GetColors compares it with each bar's tick
            // distance from the session start to colour initial balance cells.
            long offset = TPOChartSettings.InitialBalanceRange;

            Font drawableFont = null;
            // Font size in pixels equals the cell width, or the smaller of width and height when
            // the ratio is not fixed. For example xScale 12 and scaleHeight 9 with FixedRatio off
            // give a 9-pixel font; at 6 pixels or less no font is created and only boxes can be
            // drawn.
            int multiplyWidth = xScale;
            if (!TPOChartSettings.FixedRatio)
                multiplyWidth = Math.Min(xScale, scaleHeight);

            if (multiplyWidth >= 7)
                drawableFont = new Font(this.TPOChartSettings.Font.Name,
                    multiplyWidth,
                    this.TPOChartSettings.Font.Style, GraphicsUnit.Pixel);

            // Times of the first and last visible screen points bound the profiles used for the
            // min/max pass; an empty screen data sequence makes First throw, which the outer catch
            // logs.
            var _topLeftTime = cacheData.First().Time;
            var _bottomRightTime = cacheData.Last().Time;

            // Boxes are drawn when the style asks for them or when cells are too small for text.
            // Cell borders are added only for boxes at least 2 pixels wide and 3 pixels high.
            bool drawBoxes = this.TPOChartSettings.DisplayStyle == TPOChartDisplayStyle.Boxes || drawableFont == null;
            bool drawBorders = drawBoxes && xScale > 1 && scaleHeight > 2;

            var currentSymbol = _chart.Model.Symbol;

            var displayedProfiles = new Dictionary<DateTime, TPOChartRendereDisplayedProfile>();

            TPOChartCasheItem tpoCashItem = (TPOChartCasheItem)p.EvnorixChart.MainCashItemSeries.CashItem;

            // Technical zone widths (room for row counts, the bar, markers) must be known before
            // any x is computed, because every layout formula below adds the left and right zone
            // widths.
            foreach (var profile in tpoCashItem.Profiles)
            {
                if (profile.Profiles.Count != 0)
                    profile.CalculateTechnicalZonesWidth(gr, drawableFont, xScale, scaleHeight);
            }

            // POC ray bands are painted first so that level lines and letters are drawn on top of
            // them.
            DrawPocRays(gr, tpoCashItem, window, clientRectangle, xScale, scaleHeight, halfScaleHeight);

            #region Calculate min & max
            // Totals of volume and delta across profiles that overlap the visible time range.
            // DeltaProfile and VolumeProfile colouring scale each profile's alpha against these,
            // so shading is relative to the visible profiles only.
            MinMax minmaxTotalVolume = new MinMax();
            MinMax minmaxTotalDelta = new MinMax();

            foreach (var profile in tpoCashItem.Profiles)
            {
                if (profile.Profiles.Count == 0)
                    continue;

                // A profile is kept when its time span overlaps the visible span: it ends at or
                // after the first visible time and starts at or before the last.
                if (profile.RightTime.Ticks < _topLeftTime) continue;
                if (profile.LeftTime.Ticks > _bottomRightTime) continue;

                var vi = profile.GetTPOChartItemVolumeInfo(tpoCashItem.historicalData, _chart.Model.SessionsContainer, this.TPOChartSettings.VolumeProfileContentSettings.Field, this.TPOChartSettings.VolumeProfileContentSettings.ValueAreaPerc);
                if (vi == null) continue;

                minmaxTotalVolume.Min = Math.Min(vi.TotalVolume, minmaxTotalVolume.Min);
                minmaxTotalVolume.Max = Math.Max(vi.TotalVolume, minmaxTotalVolume.Max);
                minmaxTotalDelta.Min = Math.Min(vi.TotalDelta, minmaxTotalDelta.Min);
                minmaxTotalDelta.Max = Math.Max(vi.TotalDelta, minmaxTotalDelta.Max);
            }
            #endregion Calculate min & max

            // Layout origin: the x of the first profile, shifted left by whole bar steps for bars
            // scrolled out of view. Each profile then takes its width plus zones, and
            // MarginBetweenProfiles separates it from the next. DrawPocRays and the box pass below
            // use the same formula and must stay in step with it.
            int firstElementIndex = (int)(window.i1 - window.im);  
            int offsetLeft = clientRectangle.Left - (firstElementIndex * xScale); 

            try
            {
                // One pen per level type, built from the current colour, width and style settings
                // on every draw; they become the Pen of the level entries created below.
                Pen vahvalPen = Utils.ProcessPen(TPOChartSettings.VAHVALColor.Color, TPOChartSettings.VAHVALLineWidth, TPOChartSettings.VAHVALLineStyle);
                Pen pocPen = Utils.ProcessPen(TPOChartSettings.POCColor.Color, TPOChartSettings.POCLineWidth, TPOChartSettings.POCLineStyle);
                Pen singlesPen = Utils.ProcessPen(TPOChartSettings.SinglesColor.Color, TPOChartSettings.SinglesLineWidth, TPOChartSettings.SinglesLineStyle);
                Pen openGapsPen = Utils.ProcessPen(TPOChartSettings.ExtendOpenMarkersColor.Color, TPOChartSettings.ExtendOpenMarkersLineWidth, TPOChartSettings.ExtendOpenMarkersLineStyle);
                Pen closeGapsPen = Utils.ProcessPen(TPOChartSettings.ExtendCloseMarkersColor.Color, TPOChartSettings.ExtendCloseMarkersLineWidth, TPOChartSettings.ExtendCloseMarkersLineStyle);
                Pen initialBalanceHighLinePen = Utils.ProcessPen(TPOChartSettings.InitialBalanceHighLineColor.Color, TPOChartSettings.InitialBalanceHighLineWidth, TPOChartSettings.InitialBalanceHighLineStyle);
                Pen initialBalanceLowLinePen = Utils.ProcessPen(TPOChartSettings.InitialBalanceLowLineColor.Color, TPOChartSettings.InitialBalanceLowLineWidth, TPOChartSettings.InitialBalanceLowLineStyle);
                Pen initialBalanceMidLinePen = Utils.ProcessPen(TPOChartSettings.InitialBalanceMidLineColor.Color, TPOChartSettings.InitialBalanceMidLineWidth, TPOChartSettings.InitialBalanceMidLineStyle);
                Pen initialBalanceEx1UpPen = Utils.ProcessPen(TPOChartSettings.InitialBalanceExtension1UpperLineColor.Color, TPOChartSettings.InitialBalanceExtension1UpperLineWidth, TPOChartSettings.InitialBalanceExtension1UpperLineStyle);
                Pen initialBalanceEx1BottomPen = Utils.ProcessPen(TPOChartSettings.InitialBalanceExtension1BottomLineColor.Color, TPOChartSettings.InitialBalanceExtension1BottomLineWidth, TPOChartSettings.InitialBalanceExtension1BottomLineStyle);
                Pen initialBalanceEx2UpPen = Utils.ProcessPen(TPOChartSettings.InitialBalanceExtension2UpperLineColor.Color, TPOChartSettings.InitialBalanceExtension2UpperLineWidth, TPOChartSettings.InitialBalanceExtension2UpperLineStyle);
                Pen initialBalanceEx2BottomPen = Utils.ProcessPen(TPOChartSettings.InitialBalanceExtension2BottomLineColor.Color, TPOChartSettings.InitialBalanceExtension2BottomLineWidth, TPOChartSettings.InitialBalanceExtension2BottomLineStyle);
                Pen initialBalanceEx3UpPen = Utils.ProcessPen(TPOChartSettings.InitialBalanceExtension3UpperLineColor.Color, TPOChartSettings.InitialBalanceExtension3UpperLineWidth, TPOChartSettings.InitialBalanceExtension3UpperLineStyle);
                Pen initialBalanceEx3BottomPen = Utils.ProcessPen(TPOChartSettings.InitialBalanceExtension3BottomLineColor.Color, TPOChartSettings.InitialBalanceExtension3BottomLineWidth, TPOChartSettings.InitialBalanceExtension3BottomLineStyle);
                Pen initialBalanceEx4UpPen = Utils.ProcessPen(TPOChartSettings.InitialBalanceExtension4UpperLineColor.Color, TPOChartSettings.InitialBalanceExtension4UpperLineWidth, TPOChartSettings.InitialBalanceExtension4UpperLineStyle);
                Pen initialBalanceEx4BottomPen = Utils.ProcessPen(TPOChartSettings.InitialBalanceExtension4BottomLineColor.Color, TPOChartSettings.InitialBalanceExtension4BottomLineWidth, TPOChartSettings.InitialBalanceExtension4BottomLineStyle);
                Pen midPointPen = Utils.ProcessPen(TPOChartSettings.ExtendMidPointColor.Color, TPOChartSettings.ExtendMidPointLineWidth, TPOChartSettings.ExtendMidPointLineStyle);
                Pen profilePocPen = Utils.ProcessPen(TPOChartSettings.VolumeAnalysisPOCLineColor.Color, TPOChartSettings.VolumeAnalysisPOCLineWidth, TPOChartSettings.VolumeAnalysisPOCLineStyle);
                Pen profileVaPen = Utils.ProcessPen(TPOChartSettings.VolumeAnalysisValueAreaLineColor.Color, TPOChartSettings.VolumeAnalysisValueAreaLineWidth, TPOChartSettings.VolumeAnalysisValueAreaLineStyle);

                // Pending level lines keyed by formatted price plus level type. An entry is
                // created while processing its profile and drawn later, when a following profile
                // ends it or after the last profile. A new entry with the same key replaces the
                // older one, whose segment is then not drawn.
                var dic = new Dictionary<string, LevelData>();
                int prevLeftLevelsBorder = 0;
                int nextLeftLevelsBorder = 0;
                // Lines of the levels keyed by price and level type
                foreach (var profile in tpoCashItem.Profiles)
                {
                    if (profile.Profiles.Count == 0)
                        continue;

                    // Highest and lowest price rows of this profile; a pending non-ray line whose
                    // price falls inside this range ends at this profile.
                    double maxProfile = profile.Profiles.Max(kv => kv.Key);
                    double minProfile = profile.Profiles.Min(kv => kv.Key);

                    nextLeftLevelsBorder = offsetLeft;

                    // Right edge of this profile: offsetLeft plus bar width times XScale plus both
                    // technical zones. For example offsetLeft 100, Width 10, XScale 8, left zone
                    // 20 and right zone 15 give 100 + 100 + 15 = 215.
                    prevLeftLevelsBorder = nextLeftLevelsBorder + (int)(profile.Width * window.XScale + profile.LeftTechnicalZoneWidth) + profile.RightTechnicalZoneWidth;
                    int prevIndentLevelsLeft = profile.LeftTechnicalZoneWidth;

                    // Keys are collected and removed after the loop because a Dictionary cannot be
                    // modified while it is being enumerated.
                    List<string> removedKeys = new();

                    // Draw and drop the lines which end at the current TPO profile
                    foreach (var kvp in dic)
                    {
                        // b becomes true when the entry's level type is set to end at the end of
                        // its own profile, so the line stops at this next profile regardless of
                        // price. Both upper and lower extension entries of one extension number
                        // share the same mode setting.
                        bool b = false;
                        if (kvp.Value.LevelType == ProfileLevelType.vh && this.TPOChartSettings.ValueAreaLinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.poc && this.TPOChartSettings.POCDrawLinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.ss && this.TPOChartSettings.SinglesDrawLinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.txOpg && this.TPOChartSettings.OpenMarkersDrawLinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.txClg && this.TPOChartSettings.CloseMarkersDrawLinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.ibh && this.TPOChartSettings.InitialBalanceHighDrawLinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.ibl && this.TPOChartSettings.InitialBalanceLowDrawLinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.ibMd && this.TPOChartSettings.InitialBalanceMidDrawLinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.ibx1 && this.TPOChartSettings.InitialBalanceExtension1LinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.ibx1_2 && this.TPOChartSettings.InitialBalanceExtension1LinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.ibx2 && this.TPOChartSettings.InitialBalanceExtension2LinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.ibx2_2 && this.TPOChartSettings.InitialBalanceExtension2LinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.ibx3 && this.TPOChartSettings.InitialBalanceExtension3LinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.ibx3_2 && this.TPOChartSettings.InitialBalanceExtension3LinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.ibx4 && this.TPOChartSettings.InitialBalanceExtension4LinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.ibx4_2 && this.TPOChartSettings.InitialBalanceExtension4LinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.vap && this.TPOChartSettings.VolumeAnalysisPOCDrawLinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.vavl && this.TPOChartSettings.VolumeAnalysisValueAreaDrawLinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;
                        else if (kvp.Value.LevelType == ProfileLevelType.mdp && this.TPOChartSettings.MidPointDrawLinesMode == TPODrawLinesMode.EndOfCurrentProfile)
                            b = true;

                        // A line is ended either by its end-of-profile mode, or because this
                        // profile trades at its price and the line is not a ray. Ray lines
                        // therefore survive every overlap and are drawn to the last profile's
                        // right edge.
                        if (b || (kvp.Value.LevelPrice >= minProfile && kvp.Value.LevelPrice <= maxProfile && !kvp.Value.RayEnabled))
                        {
                            // For split layouts an overlapped line stops at the first bar column
                            // that touches its price, not at the profile's left edge. GetBarOffset
                            // with true counts columns from LeftIndex: if the third bar touches
                            // the price and xScale is 8, the line ends 16 pixels past the letters'
                            // start.
                            if (profile.State == TPOChartItemState.Split || profile.State == TPOChartItemState.SplitAndStandard)
                            {
                                if (!b)
                                {
                                    var t = offsetLeft + prevIndentLevelsLeft + GetBarOffset(profile, kvp.Value.LevelPrice, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, true, xScale);
                                    gr.DrawLine(kvp.Value.Pen, kvp.Value.LevelToTimeScreenCoordinate, kvp.Value.LevelToPriceScreenCoordinate, t, kvp.Value.LevelToPriceScreenCoordinate);
                                    removedKeys.Add(kvp.Key);
                                    continue;
                                }
                            }
                            // Default end: the left edge of the current profile, which also
                            // applies when the end-of-profile mode ended the line.
                            gr.DrawLine(kvp.Value.Pen, kvp.Value.LevelToTimeScreenCoordinate, kvp.Value.LevelToPriceScreenCoordinate, offsetLeft, kvp.Value.LevelToPriceScreenCoordinate);
                            removedKeys.Add(kvp.Key);
                        }
                    }

                    foreach (var removedKey in removedKeys)
                    {
                        dic.Remove(removedKey);
                    }

                    // Value area high and low lines. Each starts where that price row's letters
                    // end in this profile; levels outside the vertical window range create no
                    // entry.
                    if (this.TPOChartSettings.ShowValueArea && this.TPOChartSettings.ValueAreaLinesMode != TPODrawLinesMode.Disabled)
                    {
                        // Start & finish of the lines of the corresponding level are calculated here
                        if (profile.VolumeAreaUpperPrice >= window.FminFloatY && profile.VolumeAreaUpperPrice <= window.FmaxFloatY)
                        {
                            int finishOffset;
                            // Split: right edge, less the right zone, moved left by one xScale for
                            // each bar after the last bar that touches the price.
                            // SplitAndStandard: the standard block sits at the right, so start
                            // from its left and add the row's letter count. Otherwise: the left
                            // edge plus left zone plus the letter count, for example 100 + 20 + 5
                            // × 8 = 160.
                            if (profile.State == TPOChartItemState.Split)
                                finishOffset = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, profile.VolumeAreaUpperPrice, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                            else if (profile.State == TPOChartItemState.SplitAndStandard)
                                finishOffset = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(profile.VolumeAreaUpperPrice) ? profile.Profiles[profile.VolumeAreaUpperPrice].Count * xScale : 0);
                            else
                                finishOffset = offsetLeft + prevIndentLevelsLeft + profile.Profiles[profile.VolumeAreaUpperPrice].Count * xScale;

                            // Stores the price, the computed start x, the level's rounded screen
                            // y, the pen, the level type and whether the mode is Ray; the stored x
                            // and y become the left end of the segment drawn later.
                            dic[$"{currentSymbol.FormatPrice(profile.VolumeAreaUpperPrice)}{ProfileLevelType.vh}"]
                                = new LevelData(profile.VolumeAreaUpperPrice, finishOffset, (int)Math.Round(window.PointsConverter.GetScreenY(profile.VolumeAreaUpperPrice)), vahvalPen, ProfileLevelType.vh, TPOChartSettings.ValueAreaLinesMode == TPODrawLinesMode.Ray);
                        }

                        if (profile.VolumeAreaDownPrice >= window.FminFloatY && profile.VolumeAreaDownPrice <= window.FmaxFloatY)
                        {
                            int finishOffset;
                            if (profile.State == TPOChartItemState.Split)
                                finishOffset = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, profile.VolumeAreaDownPrice, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                            else if (profile.State == TPOChartItemState.SplitAndStandard)
                                finishOffset = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(profile.VolumeAreaDownPrice) ? profile.Profiles[profile.VolumeAreaDownPrice].Count * xScale : 0);
                            else
                                finishOffset = offsetLeft + prevIndentLevelsLeft + profile.Profiles[profile.VolumeAreaDownPrice].Count * xScale;

                            dic[$"{currentSymbol.FormatPrice(profile.VolumeAreaDownPrice)}{ProfileLevelType.vh}"]
                                = new LevelData(profile.VolumeAreaDownPrice, finishOffset, (int)Math.Round(window.PointsConverter.GetScreenY(profile.VolumeAreaDownPrice)), vahvalPen, ProfileLevelType.vh, TPOChartSettings.ValueAreaLinesMode == TPODrawLinesMode.Ray);
                        }
                    }

                    // POC lines start at the right edge less the right zone; in the split layout
                    // they are moved back to the last bar column that touches the POC price.
                    if (this.TPOChartSettings.POCType != TPOChartPOCType.None && this.TPOChartSettings.POCDrawLinesMode != TPODrawLinesMode.Disabled && profile.POCLevel >= window.FminFloatY && profile.POCLevel <= window.FmaxFloatY)
                    {
                        int finishOffset = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth;
                        if (profile.State == TPOChartItemState.Split)
                            finishOffset += GetBarOffset(profile, profile.POCLevel, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);

                        dic[$"{currentSymbol.FormatPrice(profile.POCLevel)}{ProfileLevelType.poc}"]
                            = new LevelData(profile.POCLevel, finishOffset, (int)Math.Round(window.PointsConverter.GetScreenY(profile.POCLevel)), pocPen, ProfileLevelType.poc, TPOChartSettings.POCDrawLinesMode == TPODrawLinesMode.Ray);
                    }

                    // One entry per single-print price inside the visible range, using the same
                    // start-x rules as the value area lines.
                    if (this.TPOChartSettings.SinglesDrawLinesMode != TPODrawLinesMode.Disabled && profile.Singles != null)
                    {
                        foreach (double item in profile.Singles)
                        {
                            if (item >= window.FminFloatY && item <= window.FmaxFloatY)
                            {
                                int finishOffset;
                                if (profile.State == TPOChartItemState.Split)
                                    finishOffset = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, item, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                                else if (profile.State == TPOChartItemState.SplitAndStandard)
                                    finishOffset = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(item) ? profile.Profiles[item].Count * xScale : 0);
                                else
                                    finishOffset = offsetLeft + prevIndentLevelsLeft + profile.Profiles[item].Count * xScale;

                                dic[$"{currentSymbol.FormatPrice(item)}{ProfileLevelType.ss}"] =
                                    new LevelData(item, finishOffset, (int)Math.Round(window.PointsConverter.GetScreenY(item)), singlesPen, ProfileLevelType.ss, TPOChartSettings.SinglesDrawLinesMode == TPODrawLinesMode.Ray);
                            }
                        }
                    }

                    if (this.TPOChartSettings.ShowOpenMarkers && this.TPOChartSettings.OpenMarkersDrawLinesMode != TPODrawLinesMode.Disabled && profile.OpenProfilePrice >= window.FminFloatY && profile.OpenProfilePrice <= window.FmaxFloatY)
                    {
                        // Open marker lines start where the opening price row's letters end; this
                        // start ignores the display state.
                        int x = offsetLeft + prevIndentLevelsLeft + profile.Profiles[profile.OpenProfilePrice].Count * xScale;

                        dic[$"{currentSymbol.FormatPrice(profile.OpenProfilePrice)}{ProfileLevelType.txOpg}"]
                            = new LevelData(profile.OpenProfilePrice, x, (int)Math.Round(window.PointsConverter.GetScreenY(profile.OpenProfilePrice)), openGapsPen, ProfileLevelType.txOpg, TPOChartSettings.OpenMarkersDrawLinesMode == TPODrawLinesMode.Ray);
                    }

                    if (this.TPOChartSettings.ShowCloseMarkers && this.TPOChartSettings.CloseMarkersDrawLinesMode != TPODrawLinesMode.Disabled && profile.CloseProfilePrice >= window.FminFloatY && profile.CloseProfilePrice <= window.FmaxFloatY)
                    {
                        // Close marker lines start at the right edge for Split and for any state
                        // not listed below; the two combined states start from the standard
                        // block's left edge plus the row's letter count.
                        int x = prevLeftLevelsBorder;
                        if (profile.State == TPOChartItemState.Split)
                            x = prevLeftLevelsBorder;
                        else if (profile.State == TPOChartItemState.StandardAndSplit)
                        {
                            x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(profile.CloseProfilePrice) ? profile.Profiles[profile.CloseProfilePrice].Count * xScale : 0);
                        }
                        else if (profile.State == TPOChartItemState.SplitAndStandard)
                        {
                            x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(profile.CloseProfilePrice) ? profile.Profiles[profile.CloseProfilePrice].Count * xScale : 0);
                        }
                        else
                        {
                            x = offsetLeft + prevIndentLevelsLeft + (profile.Profiles.ContainsKey(profile.CloseProfilePrice) ? profile.Profiles[profile.CloseProfilePrice].Count * xScale : 0);
                        }

                        dic[$"{currentSymbol.FormatPrice(profile.CloseProfilePrice)}{ProfileLevelType.txClg}"]
                            = new LevelData(profile.CloseProfilePrice, x, (int)Math.Round(window.PointsConverter.GetScreenY(profile.CloseProfilePrice)), closeGapsPen, ProfileLevelType.txClg, TPOChartSettings.CloseMarkersDrawLinesMode == TPODrawLinesMode.Ray);
                    }

                    // IB_Upper entries are skipped when the price is NaN or default;
                    // StandardAndSplit and SplitAndStandard share one formula here.
                    if (this.TPOChartSettings.ShowInitialBalance && this.TPOChartSettings.InitialBalanceHighDrawLinesMode != TPODrawLinesMode.Disabled && !profile.IBUpperPrice.IsNanOrDefault() && profile.IBUpperPrice >= window.FminFloatY && profile.IBUpperPrice <= window.FmaxFloatY)
                    {
                        int x;
                        if (profile.State == TPOChartItemState.Split)
                            x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, profile.IBUpperPrice, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                        else if (profile.State == TPOChartItemState.StandardAndSplit)
                            x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(profile.IBUpperPrice) ? profile.Profiles[profile.IBUpperPrice].Count * xScale : 0);
                        else if (profile.State == TPOChartItemState.SplitAndStandard)
                            x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(profile.IBUpperPrice) ? profile.Profiles[profile.IBUpperPrice].Count * xScale : 0);
                        else
                            x = offsetLeft + prevIndentLevelsLeft + profile.Profiles[profile.IBUpperPrice].Count * xScale;

                        dic[$"{currentSymbol.FormatPrice(profile.IBUpperPrice)}{ProfileLevelType.ibh}"]
                            = new LevelData(profile.IBUpperPrice, x, (int)Math.Round(window.PointsConverter.GetScreenY(profile.IBUpperPrice)), initialBalanceHighLinePen, ProfileLevelType.ibh, this.TPOChartSettings.InitialBalanceHighDrawLinesMode == TPODrawLinesMode.Ray);
                    }

                    if (this.TPOChartSettings.ShowInitialBalance && this.TPOChartSettings.InitialBalanceLowDrawLinesMode != TPODrawLinesMode.Disabled && !profile.IBDownPrice.IsNanOrDefault() && profile.IBDownPrice >= window.FminFloatY && profile.IBDownPrice <= window.FmaxFloatY)
                    {
                        int x;
                        if (profile.State == TPOChartItemState.Split)
                            x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, profile.IBDownPrice, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                        else if (profile.State == TPOChartItemState.StandardAndSplit)
                            x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(profile.IBDownPrice) ? profile.Profiles[profile.IBDownPrice].Count * xScale : 0);
                        else if (profile.State == TPOChartItemState.SplitAndStandard)
                            x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(profile.IBDownPrice) ? profile.Profiles[profile.IBDownPrice].Count * xScale : 0);
                        else
                            x = offsetLeft + prevIndentLevelsLeft + profile.Profiles[profile.IBDownPrice].Count * xScale;

                        dic[$"{currentSymbol.FormatPrice(profile.IBDownPrice)}{ProfileLevelType.ibl}"]
                            = new LevelData(profile.IBDownPrice, x, (int)Math.Round(window.PointsConverter.GetScreenY(profile.IBDownPrice)), initialBalanceLowLinePen, ProfileLevelType.ibl, this.TPOChartSettings.InitialBalanceLowDrawLinesMode == TPODrawLinesMode.Ray);
                    }

                    // The initial balance mid price is checked the same way as the high and low;
                    // when the price has no row in the profile, the standard layout adds no letter
                    // width.
                    double ib_midpoint = profile.IB_Mid;
                    if (this.TPOChartSettings.ShowInitialBalance && this.TPOChartSettings.InitialBalanceMidDrawLinesMode != TPODrawLinesMode.Disabled && !ib_midpoint.IsNanOrDefault() && ib_midpoint >= window.FminFloatY && ib_midpoint <= window.FmaxFloatY)
                    {
                        int x;
                        if (profile.State == TPOChartItemState.Split)
                            x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, ib_midpoint, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                        else if (profile.State == TPOChartItemState.StandardAndSplit)
                            x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(ib_midpoint) ? profile.Profiles[ib_midpoint].Count * xScale : 0);
                        else if (profile.State == TPOChartItemState.SplitAndStandard)
                            x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(ib_midpoint) ? profile.Profiles[ib_midpoint].Count * xScale : 0);
                        else
                            x = offsetLeft + prevIndentLevelsLeft + (profile.Profiles.ContainsKey(ib_midpoint) ? profile.Profiles[ib_midpoint].Count * xScale : 0);

                        dic[$"{currentSymbol.FormatPrice(ib_midpoint)}{ProfileLevelType.ibMd}"]
                            = new LevelData(ib_midpoint, x, (int)Math.Round(window.PointsConverter.GetScreenY(ib_midpoint)), initialBalanceMidLinePen, ProfileLevelType.ibMd, this.TPOChartSettings.InitialBalanceMidDrawLinesMode == TPODrawLinesMode.Ray);
                    }


                    // Extension levels lie a percentage of the initial balance range beyond its
                    // high and low. For example a range of 20 with InitialBalanceExtension1Value
                    // 50 gives 10, so the upper line is at IBUpperPrice + 10 and the lower at
                    // IBDownPrice − 10. These entries do not check ShowInitialBalance.
                    double ib_range = profile.IB_Range;
                    if (this.TPOChartSettings.InitialBalanceExtension1LinesMode != TPODrawLinesMode.Disabled)
                    {
                        double resultX1 = ib_range / 100 * this.TPOChartSettings.InitialBalanceExtension1Value;

                        var d = profile.IBUpperPrice + resultX1;
                        if (d >= window.FminFloatY && d <= window.FmaxFloatY)
                        {
                            int x;
                            if (profile.State == TPOChartItemState.Split)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, d, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                            else if (profile.State == TPOChartItemState.StandardAndSplit)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(d) ? profile.Profiles[d].Count * xScale : 0);
                            else if (profile.State == TPOChartItemState.SplitAndStandard)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(d) ? profile.Profiles[d].Count * xScale : 0);
                            else
                                x = offsetLeft + prevIndentLevelsLeft + (profile.Profiles.ContainsKey(d) ? profile.Profiles[d].Count * xScale : 0);

                            dic[$"{currentSymbol.FormatPrice(d)}{ProfileLevelType.ibx1}"] =
                                new LevelData(d, x, (int)Math.Round(window.PointsConverter.GetScreenY(d)), initialBalanceEx1UpPen, ProfileLevelType.ibx1, this.TPOChartSettings.InitialBalanceExtension1LinesMode == TPODrawLinesMode.Ray);
                        }

                        // Lower counterpart of the same extension, keyed with its own level type
                        // so it never overwrites the upper line at an equal price.
                        var l = profile.IBDownPrice - resultX1;
                        if (l >= window.FminFloatY && l <= window.FmaxFloatY)
                        {
                            int x;
                            if (profile.State == TPOChartItemState.Split)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, l, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                            else if (profile.State == TPOChartItemState.StandardAndSplit)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(l) ? profile.Profiles[l].Count * xScale : 0);
                            else if (profile.State == TPOChartItemState.SplitAndStandard)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(l) ? profile.Profiles[l].Count * xScale : 0);
                            else
                                x = offsetLeft + prevIndentLevelsLeft + (profile.Profiles.ContainsKey(l) ? profile.Profiles[l].Count * xScale : 0);

                            dic[$"{currentSymbol.FormatPrice(l)}{ProfileLevelType.ibx1_2}"] =
                                new LevelData(l, x, (int)Math.Round(window.PointsConverter.GetScreenY(l)), initialBalanceEx1BottomPen, ProfileLevelType.ibx1_2, this.TPOChartSettings.InitialBalanceExtension1LinesMode == TPODrawLinesMode.Ray);
                        }
                    }


                    // Second extension, same rule with its own percentage, pens and level types.
                    if (this.TPOChartSettings.InitialBalanceExtension2LinesMode != TPODrawLinesMode.Disabled)
                    {
                        double resultX2 = ib_range / 100 * this.TPOChartSettings.InitialBalanceExtension2Value;

                        var d = profile.IBUpperPrice + resultX2;
                        if (d >= window.FminFloatY && d <= window.FmaxFloatY)
                        {
                            int x;
                            if (profile.State == TPOChartItemState.Split)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, d, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                            else if (profile.State == TPOChartItemState.StandardAndSplit)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(d) ? profile.Profiles[d].Count * xScale : 0);
                            else if (profile.State == TPOChartItemState.SplitAndStandard)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(d) ? profile.Profiles[d].Count * xScale : 0);
                            else
                                x = offsetLeft + prevIndentLevelsLeft + (profile.Profiles.ContainsKey(d) ? profile.Profiles[d].Count * xScale : 0);

                            dic[$"{currentSymbol.FormatPrice(d)}{ProfileLevelType.ibx2}"] =
                                new LevelData(d, x, (int)Math.Round(window.PointsConverter.GetScreenY(d)), initialBalanceEx2UpPen, ProfileLevelType.ibx2, this.TPOChartSettings.InitialBalanceExtension2LinesMode == TPODrawLinesMode.Ray);
                        }

                        var l = profile.IBDownPrice - resultX2;
                        if (l >= window.FminFloatY && l <= window.FmaxFloatY)
                        {
                            int x;
                            if (profile.State == TPOChartItemState.Split)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, l, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                            else if (profile.State == TPOChartItemState.StandardAndSplit)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(l) ? profile.Profiles[l].Count * xScale : 0);
                            else if (profile.State == TPOChartItemState.SplitAndStandard)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(l) ? profile.Profiles[l].Count * xScale : 0);
                            else
                                x = offsetLeft + prevIndentLevelsLeft + (profile.Profiles.ContainsKey(l) ? profile.Profiles[l].Count * xScale : 0);

                            dic[$"{currentSymbol.FormatPrice(l)}{ProfileLevelType.ibx2_2}"] =
                                new LevelData(l, x, (int)Math.Round(window.PointsConverter.GetScreenY(l)), initialBalanceEx2BottomPen, ProfileLevelType.ibx2_2, this.TPOChartSettings.InitialBalanceExtension2LinesMode == TPODrawLinesMode.Ray);
                        }
                    }

                    // Third extension, same rule with its own percentage, pens and level types.
                    if (this.TPOChartSettings.InitialBalanceExtension3LinesMode != TPODrawLinesMode.Disabled)
                    {
                        double resultX3 = ib_range / 100 * this.TPOChartSettings.InitialBalanceExtension3Value;
                        var d = profile.IBUpperPrice + resultX3;
                        if (d >= window.FminFloatY && d <= window.FmaxFloatY)
                        {
                            int x;
                            if (profile.State == TPOChartItemState.Split)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, d, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                            else if (profile.State == TPOChartItemState.StandardAndSplit)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(d) ? profile.Profiles[d].Count * xScale : 0);
                            else if (profile.State == TPOChartItemState.SplitAndStandard)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(d) ? profile.Profiles[d].Count * xScale : 0);
                            else
                                x = offsetLeft + prevIndentLevelsLeft + (profile.Profiles.ContainsKey(d) ? profile.Profiles[d].Count * xScale : 0);

                            dic[$"{currentSymbol.FormatPrice(d)}{ProfileLevelType.ibx3}"] =
                                new LevelData(d, x, (int)Math.Round(window.PointsConverter.GetScreenY(d)), initialBalanceEx3UpPen, ProfileLevelType.ibx3, this.TPOChartSettings.InitialBalanceExtension3LinesMode == TPODrawLinesMode.Ray);
                        }

                        var l = profile.IBDownPrice - resultX3;
                        if (l >= window.FminFloatY && l <= window.FmaxFloatY)
                        {
                            int x;
                            if (profile.State == TPOChartItemState.Split)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, l, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                            else if (profile.State == TPOChartItemState.StandardAndSplit)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(l) ? profile.Profiles[l].Count * xScale : 0);
                            else if (profile.State == TPOChartItemState.SplitAndStandard)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(l) ? profile.Profiles[l].Count * xScale : 0);
                            else
                                x = offsetLeft + prevIndentLevelsLeft + (profile.Profiles.ContainsKey(l) ? profile.Profiles[l].Count * xScale : 0);

                            dic[$"{currentSymbol.FormatPrice(l)}{ProfileLevelType.ibx3_2}"] =
                                new LevelData(l, x, (int)Math.Round(window.PointsConverter.GetScreenY(l)), initialBalanceEx3BottomPen, ProfileLevelType.ibx3_2, this.TPOChartSettings.InitialBalanceExtension3LinesMode == TPODrawLinesMode.Ray);
                        }
                    }

                    // Fourth extension, same rule with its own percentage, pens and level types.
                    if (this.TPOChartSettings.InitialBalanceExtension4LinesMode != TPODrawLinesMode.Disabled)
                    {
                        double resultX4 = ib_range / 100 * this.TPOChartSettings.InitialBalanceExtension4Value;
                        var d = profile.IBUpperPrice + resultX4;

                        if (d >= window.FminFloatY && d <= window.FmaxFloatY)
                        {
                            int x;
                            if (profile.State == TPOChartItemState.Split)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, d, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                            else if (profile.State == TPOChartItemState.StandardAndSplit)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(d) ? profile.Profiles[d].Count * xScale : 0);
                            else if (profile.State == TPOChartItemState.SplitAndStandard)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(d) ? profile.Profiles[d].Count * xScale : 0);
                            else
                                x = offsetLeft + prevIndentLevelsLeft + (profile.Profiles.ContainsKey(d) ? profile.Profiles[d].Count * xScale : 0);

                            dic[$"{currentSymbol.FormatPrice(d)}{ProfileLevelType.ibx4}"] =
                                new LevelData(d, x, (int)Math.Round(window.PointsConverter.GetScreenY(d)), initialBalanceEx4UpPen, ProfileLevelType.ibx4, this.TPOChartSettings.InitialBalanceExtension4LinesMode == TPODrawLinesMode.Ray);
                        }

                        var l = profile.IBDownPrice - resultX4;
                        if (l >= window.FminFloatY && l <= window.FmaxFloatY)
                        {
                            int x;
                            if (profile.State == TPOChartItemState.Split)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, l, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                            else if (profile.State == TPOChartItemState.StandardAndSplit)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(l) ? profile.Profiles[l].Count * xScale : 0);
                            else if (profile.State == TPOChartItemState.SplitAndStandard)
                                x = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(l) ? profile.Profiles[l].Count * xScale : 0);
                            else
                                x = offsetLeft + prevIndentLevelsLeft + (profile.Profiles.ContainsKey(l) ? profile.Profiles[l].Count * xScale : 0);

                            dic[$"{currentSymbol.FormatPrice(l)}{ProfileLevelType.ibx4_2}"] =
                                new LevelData(l, x, (int)Math.Round(window.PointsConverter.GetScreenY(l)), initialBalanceEx4BottomPen, ProfileLevelType.ibx4_2, this.TPOChartSettings.InitialBalanceExtension4LinesMode == TPODrawLinesMode.Ray);
                        }
                    }

                    // Midpoint lines follow the same four-way start-x rules as the initial balance
                    // levels.
                    if (this.TPOChartSettings.ShowMidPoint && this.TPOChartSettings.MidPointDrawLinesMode != TPODrawLinesMode.Disabled && profile.MidPointLevel >= window.FminFloatY && profile.MidPointLevel <= window.FmaxFloatY)
                    {
                        int finishOffset;
                        if (profile.State == TPOChartItemState.Split)
                            finishOffset = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth + GetBarOffset(profile, profile.MidPointLevel, p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, false, xScale);
                        else if (profile.State == TPOChartItemState.StandardAndSplit)
                            finishOffset = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(profile.MidPointLevel) ? profile.Profiles[profile.MidPointLevel].Count * xScale : 0);
                        else if (profile.State == TPOChartItemState.SplitAndStandard)
                            finishOffset = prevLeftLevelsBorder - profile.RightTechnicalZoneWidth - profile.BaseWidth * xScale + (profile.Profiles.ContainsKey(profile.MidPointLevel) ? profile.Profiles[profile.MidPointLevel].Count * xScale : 0);
                        else
                            finishOffset = offsetLeft + prevIndentLevelsLeft + (profile.Profiles.ContainsKey(profile.MidPointLevel) ? profile.Profiles[profile.MidPointLevel].Count * xScale : 0);

                        dic[$"{currentSymbol.FormatPrice(profile.MidPointLevel)}{ProfileLevelType.mdp}"] =
                            new LevelData(profile.MidPointLevel, finishOffset, (int)Math.Round(window.PointsConverter.GetScreenY(profile.MidPointLevel)), midPointPen, ProfileLevelType.mdp, this.TPOChartSettings.MidPointDrawLinesMode == TPODrawLinesMode.Ray);
                    }


                    // Profiles without volume info add no volume-analysis lines.
                    TPOChartItemVolumeInfo vi = profile.GetTPOChartItemVolumeInfo(p.EvnorixChart.MainCashItemSeries.CashItem.historicalData, _chart.Model.SessionsContainer, this.TPOChartSettings.VolumeProfileContentSettings.Field, this.TPOChartSettings.VolumeProfileContentSettings.ValueAreaPerc);

                    // Volume analysis POC and value area lines start 5 pixels inside the volume
                    // block, which is BaseWidth × xScale wide and aligned to the profile's right
                    // edge.
                    if (vi != null && this.TPOChartSettings.VolumeProfileContentSettings.Enabled && this.TPOChartSettings.VolumeAnalysisPOCDrawLinesMode != TPODrawLinesMode.Disabled)
                    {
                        if (vi.POCLevel >= window.FminFloatY && vi.POCLevel <= window.FmaxFloatY)
                        {
                            dic[$"{currentSymbol.FormatPrice(vi.POCLevel)}{ProfileLevelType.vap}"] =
                                new LevelData(vi.POCLevel, prevLeftLevelsBorder - (profile.BaseWidth * xScale) + 5, (int)Math.Round(window.PointsConverter.GetScreenY(vi.POCLevel)), profilePocPen, ProfileLevelType.vap, this.TPOChartSettings.VolumeAnalysisPOCDrawLinesMode == TPODrawLinesMode.Ray);
                        }
                    }
                    // VAH and VAL share the level type vavl; their keys differ only by formatted
                    // price, so equal formatted prices keep one line.
                    if (vi != null && this.TPOChartSettings.VolumeProfileContentSettings.Enabled && this.TPOChartSettings.VolumeAnalysisValueAreaDrawLinesMode != TPODrawLinesMode.Disabled)
                    {
                        if (vi.VAHLevel >= window.FminFloatY && vi.VAHLevel <= window.FmaxFloatY)
                        {
                            dic[$"{currentSymbol.FormatPrice(vi.VAHLevel)}{ProfileLevelType.vavl}"] =
                                new LevelData(vi.VAHLevel, prevLeftLevelsBorder - (profile.BaseWidth * xScale) + 5, (int)Math.Round(window.PointsConverter.GetScreenY(vi.VAHLevel)), profileVaPen, ProfileLevelType.vavl, this.TPOChartSettings.VolumeAnalysisValueAreaDrawLinesMode == TPODrawLinesMode.Ray);
                        }
                        if (vi.VALLevel >= window.FminFloatY && vi.VALLevel <= window.FmaxFloatY)
                        {
                            dic[$"{currentSymbol.FormatPrice(vi.VALLevel)}{ProfileLevelType.vavl}"] =
                                new LevelData(vi.VALLevel, prevLeftLevelsBorder - (profile.BaseWidth * xScale) + 5, (int)Math.Round(window.PointsConverter.GetScreenY(vi.VALLevel)), profileVaPen, ProfileLevelType.vavl, this.TPOChartSettings.VolumeAnalysisValueAreaDrawLinesMode == TPODrawLinesMode.Ray);
                        }
                    }

                    // Next profile starts after this one's right edge plus the configured margin.
                    offsetLeft = prevLeftLevelsBorder + this.TPOChartSettings.MarginBetweenProfiles;
                }

                // Lines still pending after the last profile run to that profile's right edge.
                foreach (var kvp in dic)
                {
                    gr.DrawLine(kvp.Value.Pen, kvp.Value.LevelToTimeScreenCoordinate, kvp.Value.LevelToPriceScreenCoordinate, prevLeftLevelsBorder, kvp.Value.LevelToPriceScreenCoordinate);
                }
            }
            catch (Exception ex)
            {
                // An exception anywhere in the level-line pass is logged and the remaining lines
                // are skipped, but the profile boxes below are still drawn.
                Core.Instance.Loggers.Log(ex);
            }

            // Only the last profile gets a minimum volume block width. Last throws on an empty
            // profile list, which the outer catch logs.
            var tpoChartLastProfile = tpoCashItem.Profiles.Last();

            // The origin is recomputed because the level pass advanced offsetLeft past the last
            // profile.
            firstElementIndex = (int)(window.i1 - window.im);
            offsetLeft = clientRectangle.Left - (firstElementIndex * xScale);

            // Render the boxes of the profiles
            foreach (var profile in tpoCashItem.Profiles)
            {
                if (profile.Profiles.Count == 0)
                    continue;

                // Hover state for this profile only: the first cell containing the cursor sets it,
                // and later cells do not overwrite the bar index.
                bool hover = false;
                int profileCurrentHoveredIndex = -1; // current profile hovered index bar

                TPOChartItemVolumeInfo volumeInfo = profile.GetTPOChartItemVolumeInfo(historicalData, _chart.Model.SessionsContainer, this.TPOChartSettings.VolumeProfileContentSettings.Field, this.TPOChartSettings.VolumeProfileContentSettings.ValueAreaPerc);

                int leftOffsetPerBoxRectangle = offsetLeft;
                // Same width formula as the level pass, so boxes and lines line up.
                int rightOffsetPerBoxRectangle = leftOffsetPerBoxRectangle + (int)(profile.Width * window.XScale + profile.LeftTechnicalZoneWidth) + profile.RightTechnicalZoneWidth;
                // Screen y of the highest and lowest price rows; the box is built between them.
                int yUpperOffsetPerBox = (int)Math.Round(window.PointsConverter.GetScreenY(profile.Profiles.Max(kv => kv.Key)));
                int yLowerOffsetPerBox = (int)Math.Round(window.PointsConverter.GetScreenY(profile.Profiles.Min(kv => kv.Key)));
                int leftTechnicalZoneWidth = profile.LeftTechnicalZoneWidth;

                // The profile is out of the visible area
                if (rightOffsetPerBoxRectangle < clientRectangle.Left || leftOffsetPerBoxRectangle > clientRectangle.Right || profile.Profiles.Count == 0)
                {
                    offsetLeft = rightOffsetPerBoxRectangle + this.TPOChartSettings.MarginBetweenProfiles;
                    continue;
                }

                // Draw one TPO profile here
                long profileSessionTicks = historicalData[profile.LeftIndex, SeekOriginHistory.Begin].TicksLeft;

                // Full box: from the profile's left to right edge, and from half a cell above the
                // top row's y to half a cell below the bottom row's y. For example rows at y 40
                // and 100 with scaleHeight 12 give y 34 and height 72.
                Rectangle fullRectangleOfCurrentProfile = new Rectangle(leftOffsetPerBoxRectangle, yUpperOffsetPerBox - halfScaleHeight, rightOffsetPerBoxRectangle - leftOffsetPerBoxRectangle, yLowerOffsetPerBox - yUpperOffsetPerBox + scaleHeight);
                Rectangle internalRectangleOfCurrentProfile = fullRectangleOfCurrentProfile;

                // Overloaded profiles show only a filled box and a centred message; they get no
                // hover, frame or entry in the displayed profiles.
                if (profile.Overloaded)
                {
                    gr.FillRectangle(this.TPOChartSettings.InvalidProfileColor.Brush, fullRectangleOfCurrentProfile);
                    gr.DrawString(loc._("Too many price levels"), _chart.Font, this.TPOChartSettings.InvalidProfileTextColor.Brush, fullRectangleOfCurrentProfile, Utils.StringFormatCenterCenter);
                    offsetLeft = rightOffsetPerBoxRectangle + this.TPOChartSettings.MarginBetweenProfiles;
                    continue;
                }

                #region Volume Section

                // The volume profile block is drawn only when enabled and the profile produced
                // volume info.
                if (this.TPOChartSettings.VolumeProfileContentSettings.Enabled && volumeInfo != null)
                {
                    var volumeProfileBoxRectangle = fullRectangleOfCurrentProfile;
                    volumeProfileBoxRectangle.Width = profile.BaseWidth * xScale;
                    // The block is BaseWidth columns wide and aligned to the box's right edge.
                    volumeProfileBoxRectangle.X = fullRectangleOfCurrentProfile.Right - volumeProfileBoxRectangle.Width;

                    // The last profile's block is at least 30 pixels wide.
                    if (profile == tpoChartLastProfile)
                        volumeProfileBoxRectangle.Width = Math.Max(volumeProfileBoxRectangle.Width, 30);

                    // Inset by 2 pixels on the left and made 3 narrower, leaving 1 pixel on the
                    // right.
                    volumeProfileBoxRectangle.X = volumeProfileBoxRectangle.X + 2;
                    volumeProfileBoxRectangle.Width = volumeProfileBoxRectangle.Width - 3;

                    List<VolumeProfileParameters> vpParameterses = new List<VolumeProfileParameters>();

                    // One parameters object per profile, built from the profile's own volume
                    // analysis data.
                    VolumeProfileParameters volumeProfileParameters = new VolumeProfileParameters(volumeInfo.VolumeAnalysisData);

                    vpParameterses.Add(volumeProfileParameters);
                    volumeProfileParameters.ProfileFootprints.Add(this.TPOChartSettings.VolumeProfileFootprint);

                    // The shared footprint settings object gets this profile's rectangle before
                    // drawing, so each profile overwrites the previous one's rectangle.
                    this.TPOChartSettings.VolumeProfileFootprint.Rectangle = volumeProfileBoxRectangle;

                    var vpParametersCollection = new VolumeProfileRendererData(vpParameterses.ToArray(),
                                                                              currentSymbol,
                                                                              window.ClientRectangle,
                                                                              window.PointsConverter);

                    vpParametersCollection.CustomStep = _chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep;
                    // Forced aggregation level 1 and the model's tick size are passed so the
                    // volume rows use the chart's own step.
                    vpParametersCollection.VolumeAnalysisForcedAggregationLevel = 1;
                    vpParametersCollection.CustomSymbolTickSize = _chart.Model.CurrentSymbolTickSize;
                    vpParametersCollection.XScale = (int)window.XScale;
                    vpParametersCollection.Chart = _chart;
                    vpParametersCollection.FormattedValueProvider = _chart.FormattedValueProvider;

                    vpParametersCollection.CustomStep = _chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep;
                    _vpRenderer.DrawVolumeProfile(vpParametersCollection, gr);
                }
                #endregion VolumeSection

                #region LetterSection
                // Split layouts rebuild letters bar by bar from the bar prices rather than from
                // the stored rows, one column per bar.
                if (profile.State != TPOChartItemState.Standard)
                {
                    // Letter step in price units: CustomStep ticks. For example CustomStep 4 with
                    // tick size 0.25 gives 1.0.
                    double customStep = this.TPOChartSettings.CustomStep * p.Symbol.TickSize;

                    int split_xPosition = internalRectangleOfCurrentProfile.Left + leftTechnicalZoneWidth;
                    int letter_index = profile.StartLetterIndex;

                    // Standard > Split puts the standard block first, then leaves a gap of one
                    // column before the per-bar columns: split_xPosition moves BaseWidth × xScale
                    // + xScale.
                    if (profile.State == TPOChartItemState.StandardAndSplit)
                    {
                        var r = internalRectangleOfCurrentProfile;
                        r.X = split_xPosition;
                        DrawProfile(gr, profile, window, clientRectangle, xScale, scaleHeight, drawableFont, r, drawBoxes, drawBorders, halfScaleHeight, 0, historicalData, minmaxTotalVolume, minmaxTotalDelta, volumeInfo, offset, profileSessionTicks, p, ref profileCurrentHoveredIndex, ref hover);
                        split_xPosition += profile.BaseWidth * xScale + xScale;
                    }

                    for (int i = profile.LeftIndex; i <= profile.RightIndex; i++)
                    {
                        HistoryItem bar = (HistoryItem)historicalData[i, SeekOriginHistory.Begin];
                        // Bars outside the configured sessions keep their column but draw nothing,
                        // so later bars stay at their positions.
                        if (_chart.Model.SessionsContainer != null && !_chart.Model.SessionsContainer.Contains(bar))
                        {
                            // remain an offset and don't draw, if the bar is not in the sessions time frame
                            split_xPosition += xScale;
                            continue;
                        }
                        // Prices are rounded to the letter step and converted to decimal so the
                        // row loop and the open, close and middle comparisons below are exact.
                        decimal open = (decimal)CoreMath.RoundToIncrement(bar[PriceType.Open], customStep);
                        decimal high = (decimal)CoreMath.RoundToIncrement(bar[PriceType.High], customStep);
                        decimal low = (decimal)CoreMath.RoundToIncrement(bar[PriceType.Low], customStep);
                        decimal close = (decimal)CoreMath.RoundToIncrement(bar[PriceType.Close], customStep);
                        decimal middle = (decimal)CoreMath.RoundToIncrement((bar[PriceType.High] + bar[PriceType.Low]) / 2, customStep);

                        TPOChartLetterDirection direction = TPOChartLetterDirection.None;
                        // Direction is open minus close rounded to the step: open 101.25 and close
                        // 100.75 with step 0.25 give 0.5, so Down; a difference that rounds to
                        // zero leaves None.
                        double dirHelper = CoreMath.RoundToIncrement((bar[PriceType.Open] - bar[PriceType.Close]), customStep);
                        if (dirHelper > 0) // bar red
                            direction = TPOChartLetterDirection.Down;
                        else if (dirHelper < 0) // bar green
                            direction = TPOChartLetterDirection.Up;

                        // The letter is the character LetterStartASCII plus the running letter
                        // index; MoveBarCount advances the index for the next bar.
                        string letter = ((char)(TPOChartLetter.LetterStartASCII + letter_index)).ToString();

                        #region letters
                        // Bars without a migrating POC leave poc at 0, so no row matches it unless
                        // a row price is 0.
                        profile.MigratingPOCs.TryGetValue(i, out double poc);

                        // One cell per step from low to high inclusive. The decimal loop avoids
                        // drift that repeated double addition could introduce between the row
                        // prices and the rounded open and close.
                        for (decimal y = low; y <= high; y += (decimal)customStep)
                        {
                            // The cell's top is the price's screen y less half a cell, so the cell
                            // is centred on the price.
                            int item_yPosition = (int)Math.Round(window.PointsConverter.GetScreenY((double)y) - halfScaleHeight);

                            Rectangle letterRectangle = new Rectangle(split_xPosition, item_yPosition, xScale, scaleHeight);

                            var hoverStatus = letterRectangle.Contains(p.CursorPosition);

                            if (!hover && hoverStatus)
                            {
                                hover = true;
                                profileCurrentHoveredIndex = i;
                            }

                            TPOChartLetterType type = TPOChartLetterType.None;

                            // The first bar's opening row is marked as profile open and bar open;
                            // the last bar's closing row as profile close and bar close. Because
                            // this is an else chain, such a row gets no halfback or other bar
                            // flags, and in a one-bar profile a row equal to both open and close
                            // is marked as open only.
                            if (i == profile.LeftIndex && y == open)
                            {
                                type = TPOChartLetterType.OpenOfProfile;
                                type |= TPOChartLetterType.OpenOfBar;
                            }
                            else if (i == profile.RightIndex && y == close)
                            {
                                type = TPOChartLetterType.CloseOfProfile;
                                type |= TPOChartLetterType.CloseOfBar;
                            }
                            else
                            {
                                if (y == open)
                                    type |= TPOChartLetterType.OpenOfBar;
                                if (y == close)
                                    type |= TPOChartLetterType.CloseOfBar;
                                if (y == middle)
                                    type |= TPOChartLetterType.Halfback;
                            }

                            // Brushes come from GetColors; backBrush may be null, in which case no
                            // fill is drawn.
                            GetColors(out SolidBrush backBrush, out SolidBrush foreBrush, profile, (double)y, direction, i, drawBoxes, i - profile.LeftIndex, historicalData, minmaxTotalVolume, minmaxTotalDelta, volumeInfo, hoverStatus, offset, profileSessionTicks, y == (decimal)poc, type, _chart.crossHairRenderer.IsBarHighlight);

                            if (drawBoxes && backBrush != null)
                                gr.FillRectangle(backBrush, letterRectangle);

                            // Markers are drawn before the text so letters stay readable over
                            // them.
                            DrawTextMarker(gr, letterRectangle, type, xScale, scaleHeight);

                            if (drawableFont != null)
                            {
                                // Text is drawn one pixel lower, and the rectangle is restored for
                                // the border drawn next.
                                letterRectangle.Y += 1;
                                gr.DrawString(letter, drawableFont, foreBrush, letterRectangle, Utils.StringFormatCenterCenter);
                                letterRectangle.Y -= 1;
                            }

                            if (drawBorders)
                            {
                                if (!this.TPOChartSettings.LetterBorderColor.Color.IsEmpty)
                                    gr.DrawRectangle(this.TPOChartSettings.LetterBorderColor.Pen, letterRectangle);
                            }
                        }

                        #endregion letters

                        letter_index = TPOChartLetter.MoveBarCount(true, letter_index);

                        split_xPosition += xScale;
                    }

                    // Split > Standard puts the standard block after the bar columns, beyond the
                    // right zone's close-marker width plus one column.
                    if (profile.State == TPOChartItemState.SplitAndStandard)
                    {
                        var r = internalRectangleOfCurrentProfile;
                        r.X = split_xPosition + profile.RightTechnicalZoneCloseMarkers + xScale;
                        DrawProfile(gr, profile, window, clientRectangle, xScale, scaleHeight, drawableFont, r, drawBoxes, drawBorders, halfScaleHeight, 0, historicalData, minmaxTotalVolume, minmaxTotalDelta, volumeInfo, offset, profileSessionTicks, p, ref profileCurrentHoveredIndex, ref hover);
                    }
                }
                else
                {
                    // Without a volume block, the frame shrinks to the widest row's letters. For
                    // example a widest row of 6 letters at xScale 8 with a 20-pixel left zone
                    // gives 6 × 8 + 20 − 1 = 67.
                    if (!this.TPOChartSettings.VolumeProfileContentSettings.Enabled)
                    {
                        // if Volume profile is disable set actually TPO profile(with width scale bar). 
                        internalRectangleOfCurrentProfile.Width = profile.Profiles.Max(kv => kv.Value.Count) * xScale + profile.LeftTechnicalZoneWidth - 1;
                    }
                    // Standard profiles draw their stored rows, starting after the left technical
                    // zone.
                    DrawProfile(gr, profile, window, clientRectangle, xScale, scaleHeight, drawableFont, internalRectangleOfCurrentProfile, drawBoxes, drawBorders, halfScaleHeight, leftTechnicalZoneWidth, historicalData, minmaxTotalVolume, minmaxTotalDelta, volumeInfo, offset, profileSessionTicks, p, ref profileCurrentHoveredIndex, ref hover);

                }
                #endregion letterSection

                if (this.TPOChartSettings.ShowBar)
                {
                    // The profile bar sits at the box's left edge, after the row-count column when
                    // that column is shown.
                    DrawBarProfileBind(gr, profile, window, fullRectangleOfCurrentProfile.X + (this.TPOChartSettings.ShowProfileRowCount ? profile.TechnicalZoneCountRowsWidth : 0), xScale);
                }

                // Row counts need a font, so they disappear when cells are too small for text.
                if (this.TPOChartSettings.ShowProfileRowCount)
                {
                    if (drawableFont != null)
                    {
                        int countRowsWidth = profile.TechnicalZoneCountRowsWidth;
                        int fontHeight = Math.Min(scaleHeight, drawableFont.Height);

                        int x = fullRectangleOfCurrentProfile.X;
                        // The count rectangle is centred in the cell with integer division:
                        // scaleHeight 15 and a font height of 11 give 7 − 5 = 2.
                        int yOffset = (scaleHeight / 2) - (fontHeight / 2);

                        foreach (KeyValuePair<double, List<TPOChartLetter>> kvp in profile.Profiles)
                        {
                            int item_yPosition = (int)Math.Round(window.PointsConverter.GetScreenY(kvp.Key) - halfScaleHeight);
                            // Rows whose cell lies wholly above or below the client area are
                            // skipped.
                            if (item_yPosition + scaleHeight < clientRectangle.Top || item_yPosition > clientRectangle.Bottom)
                                continue;

                            Rectangle rectangle = new Rectangle(x, item_yPosition + yOffset, countRowsWidth, fontHeight);
                            gr.FillRectangle(this.TPOChartSettings.ProfileRowCountBackColor.Brush, rectangle); // Draw a TPO profile step background
                            gr.DrawString(kvp.Value.Count.ToString(), drawableFont,
                                this.TPOChartSettings.ProfileRowCountForeColor.Brush, rectangle, this.TPOChartSettings.profileRowStringFormat);
                        }
                    }
                }

                #region initial balance bar

                // The initial balance bar is a 3-pixel strip from half a cell above the IB high to
                // half a cell below the IB low.
                if (this.TPOChartSettings.ShowInitialBalance && this.TPOChartSettings.InitialBalanceStyle == TPOChartInitialBalanceStyle.Bar)
                {
                    // Skipped while the upper price still equals double.MinValue or the lower
                    // equals double.MaxValue.
                    if (profile.IBUpperPrice != double.MinValue && profile.IBDownPrice != double.MaxValue)
                    {
                        int yipos = (int)Math.Round(window.PointsConverter.GetScreenY(profile.IBUpperPrice)) - halfScaleHeight;
                        int yapos = (int)Math.Round(window.PointsConverter.GetScreenY(profile.IBDownPrice)) + halfScaleHeight;
                        int xWidthIbBar = 3;

                        // Placed after the profile bar zone and, when shown, the row-count column.
                        Rectangle ibBarRectangle = new Rectangle(fullRectangleOfCurrentProfile.X + 1 + profile.TechnicalZoneShowBarWidth + (this.TPOChartSettings.ShowProfileRowCount ? profile.TechnicalZoneCountRowsWidth : 0), yipos, xWidthIbBar, yapos - yipos);
                        gr.FillRectangle(this.TPOChartSettings.InitialBalanceColor.Brush, ibBarRectangle);
                        if (!this.TPOChartSettings.InitialBalanceBorderColor.Color.IsEmpty)
                            gr.DrawRectangle(this.TPOChartSettings.InitialBalanceBorderColor.Pen, ibBarRectangle);

                        // A 7 × 7 circle centred on the opening price's y, shifted 2 pixels left
                        // so it straddles the 3-pixel strip.
                        if (this.TPOChartSettings.InitialBalanceShowOpenPriceMarkerOnIBBar)
                        {
                            Rectangle ibBarOpenPriceRectangle = ibBarRectangle;
                            ibBarOpenPriceRectangle.Y = (int)Math.Round(window.PointsConverter.GetScreenY(profile.OpenProfilePrice)) - 3;
                            ibBarOpenPriceRectangle.X -= 2;
                            ibBarOpenPriceRectangle.Height = 7;
                            ibBarOpenPriceRectangle.Width = 7;
                            gr.FillEllipse(this.TPOChartSettings.InitialBalanceColor.Brush, ibBarOpenPriceRectangle);
                            if (!this.TPOChartSettings.InitialBalanceBorderColor.Color.IsEmpty)
                                gr.DrawEllipse(this.TPOChartSettings.InitialBalanceBorderColor.Pen, ibBarOpenPriceRectangle);
                        }
                    }
                }

                #endregion

                // Records the profile's rectangle for hit testing and draws either the selected
                // frame with its buttons or the hover frame.
                DrawProfileBorders(gr, clientRectangle, profile, internalRectangleOfCurrentProfile, hover, displayedProfiles);

                // A later hovered profile replaces an earlier one, so the last hovered profile in
                // drawing order wins.
                if (hover)
                {
                    hoveredProfile = profile;
                    hoveredBarIndex = profileCurrentHoveredIndex;
                }

                offsetLeft = rightOffsetPerBoxRectangle + this.TPOChartSettings.MarginBetweenProfiles;
            }

            // State is committed only after all profiles are drawn; if an exception reaches the
            // outer catch, the previous frame's state stays.
            this.DisplayedProfiles = displayedProfiles;
            this.HoveredProfile = hoveredProfile;
            this.CurrentHoveredBarIndex = hoveredBarIndex;
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
        finally
        {
            // Restoring the caller's clip in finally ensures later renderers are not clipped to
            // this window even when drawing fails.
            gr.SetClip(clip);
        }
    }

    #region Draw POC rays

    /// <summary>
    /// Highlights the POC levels of the profiles with the enabled POC ray up to the right edge of the chart.
    /// </summary>
    private void DrawPocRays(Graphics gr, TPOChartCasheItem tpoCashItem, ChartWindow window, Rectangle clientRectangle, int xScale, int scaleHeight, int halfScaleHeight)
    {
        // Same origin and per-profile advance as the box pass, so each band lines up with its
        // profile.
        int firstElementIndex = (int)(window.i1 - window.im);
        int offsetLeft = clientRectangle.Left - (firstElementIndex * xScale);

        foreach (var profile in tpoCashItem.Profiles)
        {
            if (profile.Profiles.Count == 0)
                continue;

            int rightBorder = offsetLeft + (int)(profile.Width * window.XScale + profile.LeftTechnicalZoneWidth) + profile.RightTechnicalZoneWidth;
            // The advance sits in finally, so it still runs when the continue below skips a band
            // above or below the view; without it every later band would shift.
            try
            {
                if (profile.POCRay)
                {
                    // Band top is centred on the POC price's y, using the same half-cell offset as
                    // the letters.
                    int y = (int)Math.Round(window.PointsConverter.GetScreenY(profile.POCLevel) - halfScaleHeight);
                    if (y + scaleHeight < clientRectangle.Top || y > clientRectangle.Bottom)
                        continue;

                    // The band runs from after the left technical zone to about the right edge of
                    // the client area; the clip set in Draw trims any excess.
                    Rectangle rayRectangle = new Rectangle(offsetLeft + profile.LeftTechnicalZoneWidth, y, clientRectangle.Right - offsetLeft - 1, scaleHeight);
                    // Alpha 80 keeps the band translucent over the chart; a new brush is created
                    // for each band.
                    gr.FillRectangle(new SolidBrush(Color.FromArgb(80, this.TPOChartSettings.POCColor.Color)), rayRectangle);
                }
            }
            finally
            {
                offsetLeft = rightBorder + this.TPOChartSettings.MarginBetweenProfiles;
            }
        }
    }
    #endregion Draw POC rays

    #region Draw profile

    /// <summary>
    /// Draw one TPO profile.
    /// </summary>
    private void DrawProfile(Graphics gr, TPOChartItem profile, ChartWindow window, Rectangle clientRectangle, int xScale, int scaleHeight, Font drawableFont, Rectangle boxRectangle, bool drawBoxes, bool drawBorders, int halfScaleHeight, int leftTechnicalZoneWidth, HistoricalData historicalData, MinMax minMaxTotalVolume, MinMax minMaxTotalDelta, TPOChartItemVolumeInfo visibleStepValuesPerProfile, long initialBalanceOffsetTicks, long profileSessionTicks, ChartRendererDrawingAdvancedParams p, ref int profileCurrentHoveredIndex, ref bool hover)
    {
        // Profiles with no price rows draw nothing and leave the hover flags untouched.
        if (profile.Profiles.Count == 0)
            return;

        // One row per stored price, with one cell for each stored letter, left to right in list
        // order.
        foreach (KeyValuePair<double, List<TPOChartLetter>> kvp in profile.Profiles)
        {
            int item_yPosition = (int)Math.Round(window.PointsConverter.GetScreenY(kvp.Key) - halfScaleHeight);
            if (item_yPosition + scaleHeight < clientRectangle.Top || item_yPosition > clientRectangle.Bottom)
                continue;

            // Every row starts at the same x, so rows line up on the left and their lengths show
            // the letter counts.
            int profile_xPosition = boxRectangle.X + leftTechnicalZoneWidth;
            for (int i = 0; i < kvp.Value.Count; i++)
            {
                TPOChartLetter letter = kvp.Value[i];

                Rectangle letterRectangle = new Rectangle(profile_xPosition, item_yPosition, xScale, scaleHeight);

                var hoverStatus = letterRectangle.Contains(p.CursorPosition);
                // Both sides are evaluated, but the result matches the short-circuit form: only
                // the first hovered cell sets the flag and bar index.
                if (!hover & hoverStatus)
                {
                    hover = true;
                    profileCurrentHoveredIndex = letter.BarIndex;
                }

                // Stored letters carry their own direction, bar index, migrating POC flag and
                // type, so colours match the split layout's per-bar computation.
                GetColors(out SolidBrush backBrush, out SolidBrush foreBrush, profile, kvp.Key, letter.Direction, letter.BarIndex, drawBoxes, letter.BarIndex - profile.LeftIndex, historicalData, minMaxTotalVolume, minMaxTotalDelta, visibleStepValuesPerProfile, hoverStatus, initialBalanceOffsetTicks, profileSessionTicks, letter.MigratinPOC, letter.LetterType, _chart.crossHairRenderer.IsBarHighlight);

                if (drawBoxes && backBrush != null)
                    gr.FillRectangle(backBrush, letterRectangle);

                DrawTextMarker(gr, letterRectangle, letter.LetterType, xScale, scaleHeight);

                if (drawableFont != null)
                {
                    // The text is drawn one pixel lower, as in the split layout, and the rectangle
                    // is restored.
                    letterRectangle.Y++;
                    gr.DrawString(letter.Identifier, drawableFont, foreBrush, letterRectangle, Utils.StringFormatCenterCenter);
                    letterRectangle.Y--;
                }

                // Each cell gets a left divider; a hovered cell's divider uses the theme accent
                // colour, with a new pen created for it.
                if (drawBorders)
                {
                    gr.DrawLine(hoverStatus ? new Pen(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor) : this.TPOChartSettings.LetterBorderColor.Pen, profile_xPosition, letterRectangle.Y, profile_xPosition, letterRectangle.Bottom);
                }

                profile_xPosition += xScale;
            }

            // Row outline: a top and bottom line across the row's cells and a closing line on its
            // right end.
            if (drawBorders)
            {
                gr.DrawLine(this.TPOChartSettings.LetterBorderColor.Pen, boxRectangle.X + leftTechnicalZoneWidth, item_yPosition, profile_xPosition, item_yPosition);
                gr.DrawLine(this.TPOChartSettings.LetterBorderColor.Pen, boxRectangle.X + leftTechnicalZoneWidth, item_yPosition + scaleHeight, profile_xPosition, item_yPosition + scaleHeight);
                gr.DrawLine(this.TPOChartSettings.LetterBorderColor.Pen, profile_xPosition, item_yPosition, profile_xPosition, item_yPosition + scaleHeight);
            }
        }
    }
    #endregion Draw profile

    #region Get Colors

    /// <summary>
    /// Obtains the color of background and text for the specified step in a TPO profile.
    /// </summary>
    private void GetColors(out SolidBrush backBrush, out SolidBrush foreBrush, TPOChartItem profile, double key, TPOChartLetterDirection direction, int barIndex, bool forBoxes, int indexInProfile, HistoricalData historicalData, MinMax minMaxTotalVolume, MinMax minMaxTotalDelta, TPOChartItemVolumeInfo visibleStepValuesPerProfile, bool isHoveredBox, long profileOffsetTicks, long profileSessionTicks, bool isMigratingPoc, TPOChartLetterType type, bool isBarHighlight)
    {
        // Defaults: no background and the plain letter text brush. The volume and delta modes
        // return early when volume info is missing, keeping these defaults and skipping every
        // override below, including hover.
        backBrush = null;
        foreBrush = (SolidBrush)this.TPOChartSettings.LetterTextBrush.Brush;

        double volume = 0;
        // Base colour from the colouring mode; the sections below override it in order:
        // out-of-value-area custom colour, initial balance area, midpoint, final or migrating POC,
        // open and close markers, bar markers, out-of-value-area shadow, then hover. A later match
        // wins.
        switch (this.TPOChartSettings.ColoringMode)
        {
            // In letter mode (forBoxes false) only the text brush is set, taking the colour a box
            // would have used as background.
            case TPOChartColoringMode.SingleColor:
                if (forBoxes)
                {
                    backBrush = (SolidBrush)this.TPOChartSettings.SingleProfileColor.Brush;
                    foreBrush = (SolidBrush)this.TPOChartSettings.SingleProfileTextColor.Brush;
                }
                else
                {
                    foreBrush = (SolidBrush)this.TPOChartSettings.SingleProfileColor.Brush;
                }
                break;
            // Colours follow the bar's own direction, passed in per cell.
            case TPOChartColoringMode.UpDownBars:
                if (forBoxes)
                {
                    switch (direction)
                    {
                        case TPOChartLetterDirection.Down:
                            foreBrush = (SolidBrush)this.TPOChartSettings.BarDownTextColor.Brush;
                            backBrush = (SolidBrush)this.TPOChartSettings.BarDownColor.Brush;
                            break;
                        case TPOChartLetterDirection.Up:
                            foreBrush = (SolidBrush)this.TPOChartSettings.BarUpTextColor.Brush;
                            backBrush = (SolidBrush)this.TPOChartSettings.BarUpColor.Brush;
                            break;
                        case TPOChartLetterDirection.None:
                            foreBrush = (SolidBrush)this.TPOChartSettings.BarNoneTextColor.Brush;
                            backBrush = (SolidBrush)this.TPOChartSettings.BarNoneColor.Brush;
                            break;
                    }
                }
                else
                {
                    switch (direction)
                    {
                        case TPOChartLetterDirection.Down:
                            foreBrush = (SolidBrush)this.TPOChartSettings.BarDownColor.Brush;
                            break;
                        case TPOChartLetterDirection.Up:
                            foreBrush = (SolidBrush)this.TPOChartSettings.BarUpColor.Brush;
                            break;
                        case TPOChartLetterDirection.None:
                            foreBrush = (SolidBrush)this.TPOChartSettings.BarNoneColor.Brush;
                            break;
                    }
                }
                break;
            // Colours follow the whole profile's direction, so every cell of the profile matches.
            case TPOChartColoringMode.UpDownProfile:
                if (forBoxes)
                {
                    switch (profile.Direction)
                    {
                        case TPOChartLetterDirection.Down:
                            foreBrush = (SolidBrush)this.TPOChartSettings.BarDownTextColor.Brush;
                            backBrush = (SolidBrush)this.TPOChartSettings.BarDownColor.Brush;
                            break;
                        case TPOChartLetterDirection.Up:
                            foreBrush = (SolidBrush)this.TPOChartSettings.BarUpTextColor.Brush;
                            backBrush = (SolidBrush)this.TPOChartSettings.BarUpColor.Brush;
                            break;
                        case TPOChartLetterDirection.None:
                            foreBrush = (SolidBrush)this.TPOChartSettings.BarNoneTextColor.Brush;
                            backBrush = (SolidBrush)this.TPOChartSettings.BarNoneColor.Brush;
                            break;
                    }
                }
                else
                {
                    switch (profile.Direction)
                    {
                        case TPOChartLetterDirection.Down:
                            foreBrush = (SolidBrush)this.TPOChartSettings.BarDownColor.Brush;
                            break;
                        case TPOChartLetterDirection.Up:
                            foreBrush = (SolidBrush)this.TPOChartSettings.BarUpColor.Brush;
                            break;
                        case TPOChartLetterDirection.None:
                            foreBrush = (SolidBrush)this.TPOChartSettings.BarNoneColor.Brush;
                            break;
                    }
                }
                break;
            case TPOChartColoringMode.DeltaBars:
                if (visibleStepValuesPerProfile == null) return;
                // Delta of this cell's bar; a bar without volume analysis data keeps 0 and gets
                // the not-loaded colour as base.
                VolumeAnalysisData barVolumeAnalysisData = historicalData[barIndex, SeekOriginHistory.Begin].VolumeAnalysisData;
                if (barVolumeAnalysisData != null)
                    volume = barVolumeAnalysisData.Total.Delta;

                var minMaxDeltaBy = visibleStepValuesPerProfile.DeltaByBarMinMax;

                foreBrush = (SolidBrush)this.TPOChartSettings.DeltaNoneTextColor.Brush;
                var deltaBackColor = barVolumeAnalysisData != null ? this.TPOChartSettings.DeltaNoneColor.Color : this.TPOChartSettings.VolumeNotLoadedColor.Color;
                // Positive delta uses the up colours, negative the down colours; the alpha then
                // comes from the absolute delta scaled against the profile's bar delta range.
                if (volume > 0)
                {
                    foreBrush = (SolidBrush)this.TPOChartSettings.DeltaUpTextColor.Brush;
                    deltaBackColor = this.TPOChartSettings.DeltaUpColor.Color;
                }
                else if (volume < 0)
                {
                    foreBrush = (SolidBrush)this.TPOChartSettings.DeltaDownTextColor.Brush;
                    deltaBackColor = this.TPOChartSettings.DeltaDownColor.Color;
                }

                if (forBoxes)
                    backBrush = GetActualBrush(Math.Abs(volume), minMaxDeltaBy, deltaBackColor, this.TPOChartSettings.VolumeNotLoadedColor.Color);
                else
                    foreBrush = GetActualBrush(Math.Abs(volume), minMaxDeltaBy, deltaBackColor, this.TPOChartSettings.VolumeNotLoadedColor.Color);
                break;
            case TPOChartColoringMode.DeltaPrice:
                if (visibleStepValuesPerProfile == null) return;
                // Delta at this cell's price; a price missing from the map leaves volume at 0, so
                // the cell gets the neutral delta colours.
                visibleStepValuesPerProfile.TotalDeltaByPrice.TryGetValue(key, out volume);

                var minMaxDeltaPrice = visibleStepValuesPerProfile.DeltaByPriceMinMax;

                var bcolor = this.TPOChartSettings.DeltaNoneColor.Color;

                foreBrush = (SolidBrush)this.TPOChartSettings.DeltaNoneTextColor.Brush;
                if (volume > 0)
                {
                    foreBrush = (SolidBrush)this.TPOChartSettings.DeltaUpTextColor.Brush;
                    bcolor = this.TPOChartSettings.DeltaUpColor.Color;
                }
                else if (volume < 0)
                {
                    foreBrush = (SolidBrush)this.TPOChartSettings.DeltaDownTextColor.Brush;
                    bcolor = this.TPOChartSettings.DeltaDownColor.Color;
                }
                if (forBoxes)
                    backBrush = GetActualBrush(Math.Abs(volume), minMaxDeltaPrice, bcolor, this.TPOChartSettings.VolumeNotLoadedColor.Color);
                else
                    foreBrush = GetActualBrush(Math.Abs(volume), minMaxDeltaPrice, bcolor, this.TPOChartSettings.VolumeNotLoadedColor.Color);
                break;
            case TPOChartColoringMode.DeltaProfile:
                if (visibleStepValuesPerProfile == null) return;
                // The whole profile's delta, scaled against the min/max of all profiles
                // overlapping the visible range.
                volume = visibleStepValuesPerProfile.TotalDelta;

                var minMaxDeltaProfile = minMaxTotalDelta;

                var prColor = this.TPOChartSettings.DeltaNoneColor.Color;

                foreBrush = (SolidBrush)this.TPOChartSettings.DeltaNoneTextColor.Brush;
                if (volume > 0)
                {
                    foreBrush = (SolidBrush)this.TPOChartSettings.DeltaUpTextColor.Brush;
                    prColor = this.TPOChartSettings.DeltaUpColor.Color;
                }
                else if (volume < 0)
                {
                    foreBrush = (SolidBrush)this.TPOChartSettings.DeltaDownTextColor.Brush;
                    prColor = this.TPOChartSettings.DeltaDownColor.Color;
                }

                if (forBoxes)
                    backBrush = GetActualBrush(Math.Abs(volume), minMaxDeltaProfile, prColor, this.TPOChartSettings.VolumeNotLoadedColor.Color);
                else
                    foreBrush = GetActualBrush(Math.Abs(volume), minMaxDeltaProfile, prColor, this.TPOChartSettings.VolumeNotLoadedColor.Color);
                break;
            case TPOChartColoringMode.VolumeBars:
                if (visibleStepValuesPerProfile == null) return;
                // Volume of this cell's bar; no data keeps 0 and the not-loaded base colour.
                VolumeAnalysisData data = historicalData[barIndex, SeekOriginHistory.Begin].VolumeAnalysisData;
                if (data != null)
                    volume = data.Total.Volume;

                var minMaxBarVolume = visibleStepValuesPerProfile.VolumeByBarMinMax;

                foreBrush = (SolidBrush)this.TPOChartSettings.VolumeTextColor.Brush;
                var backColor = data != null ? this.TPOChartSettings.VolumeColor.Color : this.TPOChartSettings.VolumeNotLoadedColor.Color;
                if (forBoxes)
                    backBrush = GetActualBrush(volume, minMaxBarVolume, backColor, this.TPOChartSettings.VolumeNotLoadedColor.Color);
                else
                    foreBrush = GetActualBrush(volume, minMaxBarVolume, backColor, this.TPOChartSettings.VolumeNotLoadedColor.Color);
                break;
            case TPOChartColoringMode.VolumePrice:
                if (visibleStepValuesPerProfile == null) return;
                // Volume at this cell's price from the profile's volume info; a missing price
                // gives 0.
                visibleStepValuesPerProfile.TotalVolumeByPrice.TryGetValue(key, out volume);

                var minMaxPriceVolume = visibleStepValuesPerProfile.VolumeByPriceMinMax;

                foreBrush = (SolidBrush)this.TPOChartSettings.VolumeTextColor.Brush;
                var vpColor = this.TPOChartSettings.VolumeColor.Color;
                if (forBoxes)
                    backBrush = GetActualBrush(volume, minMaxPriceVolume, this.TPOChartSettings.VolumeColor.Color, this.TPOChartSettings.VolumeNotLoadedColor.Color);
                else
                    foreBrush = GetActualBrush(volume, minMaxPriceVolume, vpColor, this.TPOChartSettings.VolumeNotLoadedColor.Color);
                break;
            case TPOChartColoringMode.VolumeProfile:
                if (visibleStepValuesPerProfile == null) return;
                // The whole profile's volume, scaled against the visible profiles' volume range.
                volume = visibleStepValuesPerProfile.TotalVolume;
                var minMaxProfileByVolume = minMaxTotalVolume;

                foreBrush = (SolidBrush)this.TPOChartSettings.VolumeTextColor.Brush;
                var volumeColor = this.TPOChartSettings.VolumeColor.Color;
                if (forBoxes)
                    backBrush = GetActualBrush(volume, minMaxProfileByVolume, this.TPOChartSettings.VolumeColor.Color, this.TPOChartSettings.VolumeNotLoadedColor.Color);
                else
                    foreBrush = GetActualBrush(volume, minMaxProfileByVolume, volumeColor, this.TPOChartSettings.VolumeNotLoadedColor.Color);
                break;
            case TPOChartColoringMode.HeatMap:
                // Gradient by the bar's position in the profile: index 0 to bar count − 1, where
                // count is RightIndex − LeftIndex + 1.
                var heatmapBrush = TPOChartLetter.GetGradientColor(indexInProfile, profile.RightIndex - profile.LeftIndex + 1);
                if (forBoxes)
                {
                    foreBrush = (SolidBrush)this.TPOChartSettings.HeatmapTextColor.Brush;
                    backBrush = heatmapBrush;
                }
                else
                    foreBrush = heatmapBrush;
                break;
        }

        // All that is not included in the VA is marked by color
        if (this.TPOChartSettings.ShowValueArea && this.TPOChartSettings.OutOfValueAreaColoringMode == TPOOutOfValueAreaColoringMode.CustomColor)
        {
            // Applied only when both value area prices are non-zero; rows above the upper or below
            // the lower price take the custom colours.
            if (profile.VolumeAreaUpperPrice != 0 && profile.VolumeAreaDownPrice != 0)
            {
                if (key > profile.VolumeAreaUpperPrice || key < profile.VolumeAreaDownPrice)
                {
                    backBrush = (SolidBrush)this.TPOChartSettings.OutOfValueAreaCustomBackColor.Brush;
                    foreBrush = (SolidBrush)this.TPOChartSettings.OutOfValueAreaCustomTextColor.Brush;
                }
            }
        }

        if (this.TPOChartSettings.ShowInitialBalance)
        {
            if (this.TPOChartSettings.InitialBalanceStyle == TPOChartInitialBalanceStyle.Area)
            {
                if (!this.TPOChartSettings.InitialBalanceColor.Color.IsEmpty)
                {
                    // A cell is in the initial balance when its bar started less than
                    // InitialBalanceRange ticks after the profile's first bar. For example, with a
                    // one-hour range, a bar starting 30 minutes in is coloured and one starting 60
                    // minutes in is not.
                    if (historicalData[barIndex, SeekOriginHistory.Begin].TicksLeft - profileSessionTicks < profileOffsetTicks)
                    {
                        if (forBoxes)
                        {
                            backBrush = (SolidBrush)this.TPOChartSettings.InitialBalanceColor.Brush;
                            foreBrush = (SolidBrush)this.TPOChartSettings.LetterTextBrush.Brush;
                        }
                        else
                        {
                            foreBrush = (SolidBrush)this.TPOChartSettings.InitialBalanceColor.Brush;
                        }
                    }
                }
            }
        }

        // MidPoint
        if (this.TPOChartSettings.ShowMidPoint)
        {
            // Midpoint rows take the midpoint colour as background, or as text in letter mode,
            // unless that colour is empty.
            if (key == profile.MidPointLevel)
            {
                if (forBoxes)
                {
                    if (!this.TPOChartSettings.MidPointColor.Color.IsEmpty)
                        backBrush = (SolidBrush)this.TPOChartSettings.MidPointColor.Brush;
                    foreBrush = (SolidBrush)this.TPOChartSettings.LetterTextBrush.Brush;
                }
                else if (!this.TPOChartSettings.MidPointColor.Color.IsEmpty)
                    foreBrush = (SolidBrush)this.TPOChartSettings.MidPointColor.Brush;
            }
        }

        // POCs
        bool isThisPoc = key == profile.POCLevel;
        // The final POC takes precedence over the migrating POC on the same cell because of the
        // else.
        if ((this.TPOChartSettings.POCType == TPOChartPOCType.Final || this.TPOChartSettings.POCType == TPOChartPOCType.FinalMigrating) && isThisPoc)
        {
            if (forBoxes)
            {
                if (!this.TPOChartSettings.POCFinalColor.Color.IsEmpty)
                    backBrush = (SolidBrush)this.TPOChartSettings.POCFinalColor.Brush;
                foreBrush = (SolidBrush)this.TPOChartSettings.LetterTextBrush.Brush;
            }
            else if (!this.TPOChartSettings.POCFinalColor.Color.IsEmpty)
                foreBrush = (SolidBrush)this.TPOChartSettings.POCFinalColor.Brush;
        }
        else if ((this.TPOChartSettings.POCType == TPOChartPOCType.Migrating || this.TPOChartSettings.POCType == TPOChartPOCType.FinalMigrating) && isMigratingPoc)
        {
            if (forBoxes)
            {
                if (!this.TPOChartSettings.POCMigratingColor.Color.IsEmpty)
                    backBrush = (SolidBrush)this.TPOChartSettings.POCMigratingColor.Brush;
                foreBrush = (SolidBrush)this.TPOChartSettings.LetterTextBrush.Brush;
            }
            else if (!this.TPOChartSettings.POCMigratingColor.Color.IsEmpty)
                foreBrush = (SolidBrush)this.TPOChartSettings.POCMigratingColor.Brush;
        }

        // Open & Close markers
        if (this.TPOChartSettings.ShowOpenMarkers && this.TPOChartSettings.OpenMarkersType == TPOChartMarkerType.LetterBackcolor)
        {
            // Only the profile's opening cell is recoloured; plain bar opens are handled by the
            // bar marker section.
            if (type.HasFlag(TPOChartLetterType.OpenOfProfile))
            {
                if (forBoxes)
                {
                    backBrush = (SolidBrush)this.TPOChartSettings.OpenMarkerColor.Brush;
                    foreBrush = (SolidBrush)this.TPOChartSettings.LetterTextBrush.Brush;
                }
                else
                {
                    foreBrush = (SolidBrush)this.TPOChartSettings.OpenMarkerColor.Brush;
                }
            }
        }

        if (this.TPOChartSettings.ShowCloseMarkers && this.TPOChartSettings.CloseMarkersType == TPOChartMarkerType.LetterBackcolor)
        {
            if (type.HasFlag(TPOChartLetterType.CloseOfProfile))
            {
                if (forBoxes)
                {
                    backBrush = (SolidBrush)this.TPOChartSettings.CloseMarkerColor.Brush;
                    foreBrush = (SolidBrush)this.TPOChartSettings.LetterTextBrush.Brush;
                }
                else
                {
                    foreBrush = (SolidBrush)this.TPOChartSettings.CloseMarkerColor.Brush;
                }
            }
        }

        // Highlight Bar Open-Close-Halfback
        if (this.TPOChartSettings.EachBarMarkersType == TPOChartMarkerType.LetterBackcolor)
        {
            // A bar marker applies when the cell's flags match the selected price type; combined
            // types match when any of their flags is set.
            if (this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.Open && type.HasFlag(TPOChartLetterType.OpenOfBar) ||
                this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.Close && type.HasFlag(TPOChartLetterType.CloseOfBar) ||
                this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.CloseAndOpen && (type.HasFlag(TPOChartLetterType.OpenOfBar) || type.HasFlag(TPOChartLetterType.CloseOfBar)) ||
                this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.Halfback && type.HasFlag(TPOChartLetterType.Halfback) ||
                (this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.CloseAndOpenAndHalfback && (type.HasFlag(TPOChartLetterType.OpenOfBar) || type.HasFlag(TPOChartLetterType.CloseOfBar) || type.HasFlag(TPOChartLetterType.Halfback)))
                )
            {
                // The close colour is the default. Halfback and Open pick their own; CloseAndOpen
                // picks open for open cells; the three-way type checks open first, then halfback.
                // A cell that is both a bar open and a halfback under the three-way type gets the
                // open colour.
                var brush = (Brush)this.TPOChartSettings.EachBarMarkerCloseColor.Brush;
                if (this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.Halfback)
                    brush = (Brush)this.TPOChartSettings.EachBarMarkerHalfBackColor.Brush;
                else if (this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.Open)
                    brush = this.TPOChartSettings.EachBarMarkerOpenColor.Brush;
                else if (this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.CloseAndOpen && type.HasFlag(TPOChartLetterType.OpenOfBar))
                    brush = (Brush)this.TPOChartSettings.EachBarMarkerOpenColor.Brush;
                else if (this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.CloseAndOpenAndHalfback)
                {
                    if (type.HasFlag(TPOChartLetterType.OpenOfBar))
                        brush = (Brush)this.TPOChartSettings.EachBarMarkerOpenColor.Brush;
                    else if (type.HasFlag(TPOChartLetterType.Halfback))
                        brush = (Brush)this.TPOChartSettings.EachBarMarkerHalfBackColor.Brush;
                }
                if (forBoxes)
                {
                    backBrush = (SolidBrush)brush;
                    foreBrush = (SolidBrush)this.TPOChartSettings.LetterTextBrush.Brush;
                }
                else
                {
                    foreBrush = (SolidBrush)brush;
                }
            }
        }

        // All that is not included in the VA is marked a shadow
        if (this.TPOChartSettings.ShowValueArea && this.TPOChartSettings.OutOfValueAreaColoringMode == TPOOutOfValueAreaColoringMode.Shadow)
        {
            // The shadow keeps each brush's colour with a fixed alpha: 50 for backgrounds and 100
            // for text, creating new brushes.
            if (profile.VolumeAreaUpperPrice != 0 && profile.VolumeAreaDownPrice != 0)
            {
                if (key > profile.VolumeAreaUpperPrice || key < profile.VolumeAreaDownPrice)
                {
                    if (backBrush != null)
                    {
                        backBrush = new SolidBrush(Color.FromArgb(50, backBrush.Color));
                    }

                    if (foreBrush != null)
                        foreBrush = new SolidBrush(Color.FromArgb(100, foreBrush.Color));
                }
            }
        }

        // Color of the profile letter above which there is a cursor.
        if (isHoveredBox && isBarHighlight)
        {
            // Hover colours are applied last so they show over every other override, but only when
            // the crosshair renderer's bar highlight is on.
            if (forBoxes)
            {
                backBrush = (SolidBrush)this.TPOChartSettings.LetterHoveredBackgroundColor.Brush;
                foreBrush = (SolidBrush)this.TPOChartSettings.LetterTextBrush.Brush;
            }
            else
            {
                foreBrush = (SolidBrush)this.TPOChartSettings.LetterHoveredBackgroundColor.Brush;
            }
        }
    }
    #endregion Get colors

    #region Draw bar profile

    /// <summary>
    /// Draws a thin bar beside the profile from its open price to its close price, coloured by the
    /// profile's direction. Its width grows with the bar step: 2 pixels up to xScale 3, 3 pixels up
    /// to 12, and 8 above that; for example xScale 10 gives 3. A border is drawn only when the
    /// border colour is not empty.
    /// </summary>
    private void DrawBarProfileBind(Graphics gr, TPOChartItem profile, ChartWindow window, int xPosition, int xScale)
    {
        int yUpperOffset = (int)Math.Round(window.PointsConverter.GetScreenY(profile.OpenProfilePrice));
        int yLowerOffset = (int)Math.Round(window.PointsConverter.GetScreenY(profile.CloseProfilePrice));

        Brush barProfileColorBrush = null;
        Pen barProfileColorBorderPen = null;
        switch (profile.Direction)
        {
            case TPOChartLetterDirection.Up:
                barProfileColorBrush = this.TPOChartSettings.ShowBarBarUpColor.Brush;
                barProfileColorBorderPen = this.TPOChartSettings.ShowBarBarUpBorderColor.Pen;
                break;
            case TPOChartLetterDirection.Down:
                barProfileColorBrush = this.TPOChartSettings.ShowBarBarDownColor.Brush;
                barProfileColorBorderPen = this.TPOChartSettings.ShowBarBarDownBorderColor.Pen;
                break;
            case TPOChartLetterDirection.None:
                barProfileColorBrush = this.TPOChartSettings.BarNoneColor.Brush;
                barProfileColorBorderPen = this.TPOChartSettings.BarNoneColor.Pen;
                break;
        }

        if (barProfileColorBrush != null)
        {
            int x = 2;

            if (xScale > 12)
                x = 8;
            else if (xScale > 3)
                x = 3;

            // The rectangle spans from the higher to the lower of the two y values; with open
            // equal to close its height is 0.
            Rectangle rectangle = new Rectangle(xPosition + 1, Math.Min(yUpperOffset, yLowerOffset), x, Math.Abs(yUpperOffset - yLowerOffset));

            gr.FillRectangle(barProfileColorBrush, rectangle);
            if (barProfileColorBorderPen != null)
                if (!barProfileColorBorderPen.Color.IsEmpty)
                    gr.DrawRectangle(barProfileColorBorderPen, rectangle);
        }
    }
    #endregion draw bar profile

    #region DrawProfileBorders

    /// <summary>
    /// Registers the profile's box for hit testing, then either draws the selected frame and its
    /// two buttons or, when hovered, the hover frame. The split button is placed 10 pixels below
    /// the box, but is raised so it stays 10 pixels above the client area's bottom; the toggle
    /// button sits 10 pixels to its right.
    /// </summary>
    private void DrawProfileBorders(Graphics gr, Rectangle clientRectangle, TPOChartItem bar, Rectangle boxRectangle, bool hover, Dictionary<DateTime, TPOChartRendereDisplayedProfile> displayedProfiles)
    {
        displayedProfiles[bar.LeftTime] = new TPOChartRendereDisplayedProfile(bar, boxRectangle);

        if (_selectedProfileDateTime == bar.LeftTime)
        {
            var y = boxRectangle.Bottom + 10;
            if (y > clientRectangle.Bottom - (MergeButtons.Height + 10))
                y = clientRectangle.Bottom - (MergeButtons.Height + 10);

            MergeButtons.IsActive = true;
            MergeButtons.Draw(gr, boxRectangle.Left, y);

            // The toggle button's active state mirrors the profile's ray flag, so it shows whether
            // the ray is on.
            HmButtons.IsActive = bar.POCRay;
            HmButtons.Draw(gr, MergeButtons.ClientRectangle.Right + 10, y);

            // A pen is created from the selected-frame settings on each call.
            gr.DrawRectangle(Utils.ProcessPen(this.TPOChartSettings.ProfileFrameColorSelected, this.TPOChartSettings.ProfileFrameWidthSelected, this.TPOChartSettings.ProfileFrameStyleSelected), boxRectangle);
        }
        else
        {
            if (hover)
                gr.DrawRectangle(Utils.ProcessPen(this.TPOChartSettings.ProfileFrameColorHovered, this.TPOChartSettings.ProfileFrameWidthHovered, this.TPOChartSettings.ProfileFrameStyleHovered), boxRectangle);
        }
    }
    #endregion drawProfile borders

    #region Marker & Split

    /// <summary>
    /// Draws open and close triangles and the bar marker strip inside or beside a cell. Cells
    /// shorter than 6 pixels get no markers. Triangles are half the smaller cell side wide: xScale
    /// 12 and scaleHeight 16 give xOffset 6 and halfScaleHeight 8, so the open triangle points at
    /// (x, y + 2), (x + 6, y + 8) and (x, y + 14).
    /// </summary>
    private void DrawTextMarker(Graphics gr, Rectangle letterRectangle, TPOChartLetterType type, int xScale, int scaleHeight)
    {
        if (letterRectangle.Height < 6)
            return;

        int xOffset = (int)Math.Round(Math.Min(xScale, scaleHeight) / 2.0);
        int halfScaleHeight = (int)Math.Round(scaleHeight / 2.0);

        if (this.TPOChartSettings.ShowOpenMarkers)
        {
            if (this.TPOChartSettings.OpenMarkersType == TPOChartMarkerType.Marker || this.TPOChartSettings.OpenMarkersType == TPOChartMarkerType.MarkerOutside)
            {
                if (type.HasFlag(TPOChartLetterType.OpenOfProfile))
                {
                    int x = letterRectangle.X;
                    // The outside variant moves the open triangle left of the cell by its width,
                    // one pixel less in letters style.
                    if (this.TPOChartSettings.OpenMarkersType == TPOChartMarkerType.MarkerOutside)
                        x -= xOffset - (this.TPOChartSettings.DisplayStyle == TPOChartDisplayStyle.Letters ? 1 : 0);

                    // The fourth point repeats the first so DrawLines closes the outline.
                    var points = new Point[] {
                            new Point(x, letterRectangle.Y + halfScaleHeight - xOffset),
                            new Point(x + xOffset, letterRectangle.Y + halfScaleHeight),
                            new Point(x, letterRectangle.Y + halfScaleHeight + xOffset),
                            new Point(x, letterRectangle.Y + halfScaleHeight - xOffset)
                        };

                    gr.FillPolygon(this.TPOChartSettings.OpenMarkerColor.Brush, points, FillMode.Winding);
                    if (!this.TPOChartSettings.OpenMarkerBorderColor.Color.IsEmpty)
                        gr.DrawLines(this.TPOChartSettings.OpenMarkerBorderColor.Pen, points);
                }
            }
        }

        if (this.TPOChartSettings.ShowCloseMarkers)
        {
            if (this.TPOChartSettings.CloseMarkersType == TPOChartMarkerType.Marker || this.TPOChartSettings.CloseMarkersType == TPOChartMarkerType.MarkerOutside)
            {
                if (type.HasFlag(TPOChartLetterType.CloseOfProfile))
                {
                    // The close triangle points left from the cell's right edge; the outside
                    // variant moves it right by its width plus one pixel.
                    int x = letterRectangle.Right;
                    if (this.TPOChartSettings.CloseMarkersType == TPOChartMarkerType.MarkerOutside)
                        x += xOffset + 1;

                    var points = new Point[] {
                            new Point(x, letterRectangle.Y + halfScaleHeight - xOffset),
                            new Point(x - xOffset, letterRectangle.Y +halfScaleHeight),
                            new Point(x, letterRectangle.Y+halfScaleHeight + xOffset),
                            new Point(x, letterRectangle.Y+halfScaleHeight - xOffset)
                        };

                    gr.FillPolygon(this.TPOChartSettings.CloseMarkerColor.Brush, points, FillMode.Winding);
                    if (!this.TPOChartSettings.CloseMarkerBorderColor.Color.IsEmpty)
                        gr.DrawLines(this.TPOChartSettings.CloseMarkerBorderColor.Pen, points);
                }
            }
        }

        // Each bar marker: a strip at the bottom of the cell, 4 pixels high (2 pixels for small cells).
        if (this.TPOChartSettings.EachBarMarkersType == TPOChartMarkerType.Marker)
        {
            if (this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.Open && type.HasFlag(TPOChartLetterType.OpenOfBar) ||
                this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.Close && type.HasFlag(TPOChartLetterType.CloseOfBar) ||
                this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.CloseAndOpen && (type.HasFlag(TPOChartLetterType.OpenOfBar) || type.HasFlag(TPOChartLetterType.CloseOfBar)) ||
                this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.Halfback && type.HasFlag(TPOChartLetterType.Halfback) ||
                (this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.CloseAndOpenAndHalfback && (type.HasFlag(TPOChartLetterType.OpenOfBar) || type.HasFlag(TPOChartLetterType.CloseOfBar) || type.HasFlag(TPOChartLetterType.Halfback)))
                )
            {
                // The strip is 4 pixels high at the cell's bottom, or 2 pixels when the cell is 10
                // pixels high or less; its border is a single line along the strip's top.
                var rec = letterRectangle;
                int h = 4;
                if (letterRectangle.Height <= 10)
                    h = 2;
                rec.Height = h;
                rec.Y = letterRectangle.Bottom - h;
                var brush = this.TPOChartSettings.EachBarMarkerCloseColor.Brush;
                var penBorder = this.TPOChartSettings.EachBarMarkerCloseBorderColor.Pen;
                if (this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.Halfback)
                {
                    brush = this.TPOChartSettings.EachBarMarkerHalfBackColor.Brush;
                    penBorder = this.TPOChartSettings.EachBarMarkerHalfBackBorderColor.Pen;
                }
                else if (this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.Open)
                {
                    brush = this.TPOChartSettings.EachBarMarkerOpenColor.Brush;
                    penBorder = this.TPOChartSettings.EachBarMarkerOpenBorderColor.Pen;
                }
                else if (this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.CloseAndOpen && type.HasFlag(TPOChartLetterType.OpenOfBar))
                {
                    brush = this.TPOChartSettings.EachBarMarkerOpenColor.Brush;
                    penBorder = this.TPOChartSettings.EachBarMarkerOpenBorderColor.Pen;
                }
                else if (this.TPOChartSettings.ShowMarkerOnEachBar == TPOChartBarPriceType.CloseAndOpenAndHalfback)
                {
                    if (type.HasFlag(TPOChartLetterType.OpenOfBar))
                    {
                        brush = this.TPOChartSettings.EachBarMarkerOpenColor.Brush;
                        penBorder = this.TPOChartSettings.EachBarMarkerOpenBorderColor.Pen;
                    }
                    else if (type.HasFlag(TPOChartLetterType.Halfback))
                    {
                        brush = this.TPOChartSettings.EachBarMarkerHalfBackColor.Brush;
                        penBorder = this.TPOChartSettings.EachBarMarkerHalfBackBorderColor.Pen;
                    }
                }

                gr.FillRectangle(brush, rec);
                if (!penBorder.Color.IsEmpty)
                    gr.DrawLine(penBorder, rec.Left, rec.Top, rec.Right, rec.Top);
            }
        }
    }

    /// <summary>
    /// Returns a horizontal pixel shift from one end of the bar columns to the first bar whose
    /// rounded high–low range contains the price. With find_lefsite it walks right from LeftIndex
    /// and adds xScale per bar before the match, checking up to RightIndex − 1. Otherwise it walks
    /// left from RightIndex and subtracts xScale per bar after the match: with xScale 8 and the
    /// match two bars before the last, it returns −16. Walking stops early, with the sum so far, at
    /// an item that is not a HistoryItemBar.
    /// </summary>
    private int GetBarOffset(TPOChartItem profile, double key, HistoricalData historicalData, bool find_lefsite, int xScale)
    {
        int result = 0;
        var tickSize = this.TPOChartSettings.CustomStep * _chart.Model.Symbol.TickSize;

        if (find_lefsite)
        {
            for (int i = profile.LeftIndex; i < profile.RightIndex; i++)
            {
                HistoryItemBar candle = historicalData[i, SeekOriginHistory.Begin] as HistoryItemBar;
                if (candle == null)
                    break;

                var high = CoreMath.RoundToIncrement(candle.High, tickSize);
                var low = CoreMath.RoundToIncrement(candle.Low, tickSize);
                if (key >= low && key <= high)
                    break;

                result += xScale;
            }
        }
        else
        {
            for (int i = profile.RightIndex; i >= profile.LeftIndex; i--)
            {
                HistoryItemBar candle = historicalData[i, SeekOriginHistory.Begin] as HistoryItemBar;
                if (candle == null)
                    break;

                var high = CoreMath.RoundToIncrement(candle.High, tickSize);
                var low = CoreMath.RoundToIncrement(candle.Low, tickSize);
                if (key >= low && key <= high)
                    break;

                result -= xScale;
            }
        }
        return result;
    }

    /// <summary>
    /// Shift applies the toggle to every profile; otherwise the selected profile, or the hovered
    /// one when nothing is selected.
    /// </summary>
    private void TogglePOC(MenuButton b)
    {
        // shift HM => remove HM from all TPOs
        if (_chart.ModifierKeys.ModifierKeys == NativeModifierKeys.Shift)
        {
            TogglePocRayForAllProfiles();
            return;
        }

        TogglePOCRayForSelectedProfile();
    }

    /// <summary>
    /// The selected profile takes priority over the hovered one. This method changes the flag only;
    /// the caller is left to trigger a redraw.
    /// </summary>
    public void TogglePOCRayForSelectedProfile()
    {
        var profile = GetProfile(_selectedProfileDateTime);
        if (profile != null)
        {
            profile.POCRay = !profile.POCRay;
            return;
        }
        if (HoveredProfile != null)
        {
            HoveredProfile.POCRay = !HoveredProfile.POCRay;
        }
    }

    /// <summary>
    /// Builds the four state items for the selected profile each time the split button asks. Each
    /// checked flag reflects the current state, each action closes over that profile, and with
    /// Shift held an action applies the state to every profile instead. Returns an empty list when
    /// nothing is selected.
    /// </summary>
    private List<NativeMenuItem> GetMergeMenuItems()
    {
        List<NativeMenuItem> items = new List<NativeMenuItem>();

        var profile = GetProfile(_selectedProfileDateTime);

        if (profile != null)
        {
            items.Add(
                new NativeMenuItem()
                {
                    Text = loc._("Standard"),
                    Checked = profile.State == TPOChartItemState.Standard,
                    IsCheckable = true,
                    Action = (i) =>
                    {
                        if (_chart.ModifierKeys.ModifierKeys == NativeModifierKeys.Shift)
                        {
                            this.SplitAll(TPOChartItemState.Standard);
                            return;
                        }

                        profile.State = TPOChartItemState.Standard;
                    }
                });
            items.Add(
                new NativeMenuItem()
                {
                    Text = loc._("Split"),
                    Checked = profile.State == TPOChartItemState.Split,
                    IsCheckable = true,
                    Action = (i) =>
                    {
                        if (_chart.ModifierKeys.ModifierKeys == NativeModifierKeys.Shift)
                        {
                            this.SplitAll(TPOChartItemState.Split);
                            return;
                        }

                        profile.State = TPOChartItemState.Split;
                    }
                });
            items.Add(new NativeMenuItem()
            {
                Text = loc._("Standard > Split"),
                Checked = profile.State == TPOChartItemState.StandardAndSplit,
                IsCheckable = true,
                Action = (i) =>
                {
                    if (_chart.ModifierKeys.ModifierKeys == NativeModifierKeys.Shift)
                    {
                        this.SplitAll(TPOChartItemState.StandardAndSplit);
                        return;
                    }

                    profile.State = TPOChartItemState.StandardAndSplit;
                }
            });
            items.Add(new NativeMenuItem()
            {
                Text = loc._("Split > Standard"),
                Checked = profile.State == TPOChartItemState.SplitAndStandard,
                IsCheckable = true,
                Action = (i) =>
                {
                    if (_chart.ModifierKeys.ModifierKeys == NativeModifierKeys.Shift)
                    {
                        this.SplitAll(TPOChartItemState.SplitAndStandard);
                        return;
                    }

                    profile.State = TPOChartItemState.SplitAndStandard;
                }
            });
        }

        return items;
    }

    /// <inheritdoc />
    public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
    {
        // Hit test against the rectangles from the last completed frame; DateTime.MinValue means
        // the click missed every profile.
        var selectedProfileDateTime = GetProfile(e.Location);

        // A click on the profile buttons keeps the current selection.
        if (_selectedProfileDateTime != DateTime.MinValue)
        {
            // While a profile is selected, clicks on its buttons are consumed here so they do not
            // clear or change the selection.
            if (MergeButtons.ClientRectangle.Contains(e.Location) || HmButtons.ClientRectangle.Contains(e.Location))
                return true;
        }

        // A changed selection requests a redraw so the frame and buttons move to the new profile
        // or disappear.
        if (selectedProfileDateTime != _selectedProfileDateTime)
        {
            _selectedProfileDateTime = selectedProfileDateTime;
            e.NeedRedraw = true;
        }

        return base.ProcessMouseDown(e);
    }

    /// <inheritdoc />
    public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
    {
        // Both buttons see every move so they can update their own hover state, then the base
        // handler runs.
        MergeButtons.ProcessMouseMove(e);
        HmButtons.ProcessMouseMove(e);

        return base.ProcessMouseMove(e);
    }

    /// <inheritdoc />
    public override bool ProcessMouseClick(ChartMouseNativeEventArgs e)
    {
        MergeButtons.ProcessMouseClick(e);
        HmButtons.ProcessMouseClick(e);

        return base.ProcessMouseClick(e);
    }

    /// <inheritdoc />
    public override void Localize()
    {
        base.Localize();

        // Button captions are refreshed with the rest of the renderer's text.
        MergeButtons.Text = loc._("Split");
        HmButtons.Text = loc._("Toggle HM");
    }

    /// <summary>
    /// Returns the LeftTime of the first displayed profile whose rectangle contains the point, or
    /// DateTime.MinValue.
    /// </summary>
    private DateTime GetProfile(Point point)
    {
        foreach (KeyValuePair<DateTime, TPOChartRendereDisplayedProfile> kvp in DisplayedProfiles)
        {
            if (kvp.Value.Rectangle.Contains(point))
                return kvp.Key;
        }

        return DateTime.MinValue;
    }

    /// <summary>
    /// Search profile on selected chart via time
    /// </summary>
    private TPOChartItem GetProfile(DateTime time)
    {
        // Returns null with no chart or with the MinValue sentinel, so an empty selection never
        // matches a profile.
        if (_chart is null)
            return null;
        if (time == DateTime.MinValue)
            return null;

        if (_chart.MainCashItemSeries?.CashItem is TPOChartCasheItem tpoCashItem)
        {
            // Matching is by LeftTime; the first profile with that start time is returned.
            if (tpoCashItem.Profiles.FirstOrDefault(e => e.LeftTime == time) is TPOChartItem tpoProfile)
            {
                return tpoProfile;
            }
        }

        return null;
    }

    /// <summary>
    /// Scales a colour's alpha by where the value lies in the range, then adds 100 and clamps to
    /// 0–255. Positive values use (value − min) / range; zero or negative values use the
    /// complement. With alpha 255, min 0 and max 100, a value of 50 gives Math.Round(127.5) = 128
    /// (halves round to even), then 228; a value of 100 gives 355, clamped to 255. A null range
    /// gives the not-loaded colour; an empty range gives the colour unchanged.
    /// </summary>
    private static SolidBrush GetActualBrush(double volume, MinMax minMaxVolume, Color calculateColor, Color nonLoadedColor)
    {
        if (minMaxVolume == null)
            return new SolidBrush(nonLoadedColor);

        double div = minMaxVolume.Max - minMaxVolume.Min;
        if (div == 0)
            return new SolidBrush(calculateColor);

        int alpha = volume > 0
            ? (int)Math.Round(calculateColor.A * ((volume - minMaxVolume.Min) / div), 0)
            : (int)Math.Round(calculateColor.A * (1 - ((volume - minMaxVolume.Min) / div)), 0);

        alpha += 100;

        if (alpha > 255)
            alpha = 255;
        else if (alpha < 0)
            alpha = 0;

        Color rc = Color.FromArgb(alpha, calculateColor);

        return new SolidBrush(rc);
    }
    #endregion

    /// <inheritdoc />
    public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
    {
        // Without a hovered profile, or when the series does not hold a TPO cache item, the base
        // menu is returned.
        var hp = this.HoveredProfile;
        if (hp == null)
            return base.GetContextMenu(e, chart);

        var cacheItem = _chart.MainCashItemSeries.CashItem as TPOChartCasheItem;
        if (cacheItem == null)
            return base.GetContextMenu(e, chart);

        return new NativeContextMenu()
        {
            Items = new()
                {
                    new()
                    {
                        // The Tag tells the shared handler the direction: false for left or
                        // previous, true for right or next. Enabled states come from the cache
                        // item's own checks, from the hovered bar index and from the stored undo
                        // index.
                        Text = loc._("Merge Left"),
                        Action = Merge,
                        Tag = false,
                        Enabled = cacheItem.AllowMerge(hp, false) != -1
                    },
                    new()
                    {
                        Text = loc._("Merge Right"),
                        Action = Merge,
                        Tag = true,
                        Enabled = cacheItem.AllowMerge(hp, true) != -1
                    },
                    new()
                    {
                        Text = loc._("Split Left"),
                        Tag = false,
                        Action = SplitByBar,
                        Enabled = cacheItem.AllowSplitByBar(CurrentHoveredBarIndex) != null
                    },
                    new()
                    {
                        Text = loc._("Split Right"),
                        Tag = true,
                        Action = SplitByBar,
                        Enabled = cacheItem.AllowSplitByBar(CurrentHoveredBarIndex) != null
                    },
                    new()
                    {
                        Text = loc._("Undo last merge"),
                        Action = UndoLastMerge,
                        Enabled = hp.prevMergeBarIndex >= 0
                    },
                    new()
                    {
                        Text = loc._("Reset"),
                        Action = Reset,
                        Enabled = cacheItem.HasMergeModifications
                    },
                    new NativeMenuSeparator(),
                    new()
                    {
                        Text = loc._("Standard"),
                        Action = StandardHovered,
                        IsCheckable = true,
                        Checked = hp.State == TPOChartItemState.Standard
                    },
                    new()
                    {
                        Text = loc._("Split"),
                        Action = SplitHovered,
                        IsCheckable = true,
                        Checked = hp.State == TPOChartItemState.Split
                    },
                    new()
                    {
                        Text = loc._("Standard > Split"),
                        Action = StandardAndSplittedHovered,
                        IsCheckable = true,
                        Checked = hp.State == TPOChartItemState.StandardAndSplit
                    },
                    new()
                    {
                        Text = loc._("Split > Standard"),
                        Action = SplitAndStandardHovered,
                        IsCheckable = true,
                        Checked = hp.State == TPOChartItemState.SplitAndStandard
                    },
                    new NativeMenuSeparator(),
                    new()
                    {
                        Text = loc._("HM"),
                        Action = TogglePOC,
                        IsCheckable = true,
                        Checked = hp.POCRay
                    },
                    new()
                    {
                        Text = loc._("Apply for all"),
                        IsCheckable = false,
                        Items = new() {
                            new() {
                                // Apply-for-all items set every profile's state; the toggle item
                                // is checked only when every profile already has its ray on.
                                Text = loc._("Standard"),
                                Action = ApplyForAll_Standard,
                                IsCheckable = true,
                            },
                            new() {
                                Text = loc._("Split"),
                                Action = ApplyForAll_Split,
                                IsCheckable = true,
                            },
                            new()
                            {
                                Text = loc._("Standard > Split"),
                                Action = ApplyForAll_StandardAndSplit,
                                IsCheckable = true,
                            },
                            new()
                            {
                                Text = loc._("Split > Standard"),
                                Action = ApplyForAll_SplitAndStandard,
                                IsCheckable = true,
                            },
                            new NativeMenuSeparator(),
                            new()
                            {
                                Text = loc._("HM"),
                                Action = ApplyForAll_HM,
                                IsCheckable = true,
                                Checked = !this.HaveAnyNoPocRayProfile,
                            },
                        },
                    },
                }
        };
    }

    /// <summary>
    /// Sets every profile of the cache item to one state, then redraws; does nothing when the
    /// series holds no TPO cache item.
    /// </summary>
    public void SplitAll(TPOChartItemState split)
    {
        var cashItem = _chart.MainCashItemSeries?.CashItem as TPOChartCasheItem;
        if (cashItem == null)
            return;

        cashItem.Profiles.ForEach(s => s.State = split);
        _chart.RedrawBuffer();
    }

    public void TogglePocRayForAllProfiles()
    {
        var cashItem = _chart.MainCashItemSeries?.CashItem as TPOChartCasheItem;
        if (cashItem == null)
            return;

        // If any profile lacks a ray, all get one; if all have rays, all lose them. This makes the
        // toggle go all-on first, then all-off.
        var b = this.HaveAnyNoPocRayProfile;
        cashItem.Profiles.ForEach(e => e.POCRay = b);
        _chart.RedrawBuffer();
    }


    private void Merge(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem item)
    {
        Merge((bool)item.Tag);
    }

    /// <summary>
    /// Merges the hovered profile with the next or the previous one
    /// </summary>
    public void Merge(bool next)
    {
        if (HoveredProfile == null)
            return;

        // The boundary bar is captured before merging, since merging changes the profiles. For a
        // hovered profile spanning bars 10 to 19, merging right stores 20 and merging left stores
        // 10; UndoLastMerge later splits at that bar.
        int prevRight = next ? HoveredProfile.RightIndex + 1 : HoveredProfile.LeftIndex;

        var info = (_chart.MainCashItemSeries?.CashItem as TPOChartCasheItem)?.Merge(HoveredProfile, next);
        _chart.RedrawBuffer();

        // The index is stored on the profile the merge returns, which is the one the undo item
        // reads.
        if (info != null)
            info.prevMergeBarIndex = prevRight;
    }

    /// <summary>
    /// Toggles the hovered profile between standard and split, or all profiles when shift is pressed
    /// </summary>
    public override bool ProcessMouseDoubleClick(ChartMouseNativeEventArgs e)
    {
        if (HoveredProfile == null)
        {
            return base.ProcessMouseDoubleClick(e);
        }

        // Shift switches every profile: all to Split when the hovered one is Standard, otherwise
        // all to Standard. Without Shift only the hovered profile switches between those two
        // states. The event is marked handled in both cases.
        if (_chart.ModifierKeys.ModifierKeys == NativeModifierKeys.Shift)
        {
            SplitAll(HoveredProfile.State == TPOChartItemState.Standard ? TPOChartItemState.Split : TPOChartItemState.Standard);
        }
        else
        {
            if (HoveredProfile.State == TPOChartItemState.Standard)
            {
                SplitHovered();
            }
            else
            {
                StandardHovered();
            }
        }

        e.Handled = true;
        return true;
    }

    public void ResetAll()
    {
        this.Reset(null);
    }

    /// <summary>
    /// Recalculates the cache item's profiles with true, which drops merge changes made through
    /// this renderer, then redraws.
    /// </summary>
    private void Reset(NativeMenuItem item)
    {
        (_chart.MainCashItemSeries?.CashItem as TPOChartCasheItem)?.RecalculateProfiles(true);
        _chart.RedrawBuffer();
    }

    /// <summary>
    /// A bool Tag selects the continuous split; any other Tag means false.
    /// </summary>
    private void SplitByBar(NativeMenuItem item)
    {
        bool continuous = false;
        var t = item.Tag;
        if (t is bool b) continuous = b;
        SplitByBar(continuous);
    }

    /// <summary>
    /// Does nothing unless the cache item allows a split at the hovered bar index.
    /// </summary>
    public void SplitByBar(bool continious)
    {
        var cashItem = _chart.MainCashItemSeries.CashItem as TPOChartCasheItem;
        if (cashItem == null)
            return;
        if (cashItem.AllowSplitByBar(CurrentHoveredBarIndex) == null)
            return;

        (_chart.MainCashItemSeries?.CashItem as TPOChartCasheItem)?.SplitByBar(CurrentHoveredBarIndex, continious: continious);
        _chart.RedrawBuffer();

        // After a manual split the hovered profile's undo index is cleared, so Undo last merge is
        // disabled for it.
        if (HoveredProfile != null)
            HoveredProfile.prevMergeBarIndex = -1;
    }

    /// <summary>
    /// Context-menu toggle: acts only on the hovered profile and redraws.
    /// </summary>
    private void TogglePOC(NativeMenuItem item)
    {
        if (HoveredProfile == null)
            return;

        HoveredProfile.POCRay = !HoveredProfile.POCRay;
        _chart.RedrawBuffer();
    }

    public void SplitHovered()
    {
        SplitHovered(null);
    }

    /// <summary>
    /// The parameterless public overloads pass null here; the menu item is not used.
    /// </summary>
    private void SplitHovered(NativeMenuItem item)
    {
        if (HoveredProfile == null)
            return;

        HoveredProfile.State = TPOChartItemState.Split;
        _chart.RedrawBuffer();
    }

    public void StandardHovered()
    {
        StandardHovered(null);
    }

    private void StandardHovered(NativeMenuItem item)
    {
        if (HoveredProfile == null)
            return;

        HoveredProfile.State = TPOChartItemState.Standard;
        _chart.RedrawBuffer();
    }

    public void StandardAndSplittedHovered()
    {
        StandardAndSplittedHovered(null);
    }

    private void StandardAndSplittedHovered(NativeMenuItem item)
    {
        if (HoveredProfile == null)
            return;

        HoveredProfile.State = TPOChartItemState.StandardAndSplit;
        _chart.RedrawBuffer();
    }

    private void SplitAndStandardHovered(NativeMenuItem item)
    {
        if (HoveredProfile == null)
            return;

        HoveredProfile.State = TPOChartItemState.SplitAndStandard;
        _chart.RedrawBuffer();
    }

    /// <summary>
    /// True when at least one profile has its ray off. It assumes the series holds a
    /// TPOChartCasheItem.
    /// </summary>
    private bool HaveAnyNoPocRayProfile => ((TPOChartCasheItem)_chart.MainCashItemSeries?.CashItem).Profiles.Any(e => !e.POCRay);

    public void UndoLastMerge()
    {
        // Undo splits the merged profile at the stored boundary and clears the index, so each
        // merge can be undone only once.
        if (HoveredProfile != null && HoveredProfile.prevMergeBarIndex >= 0)
        {
            (_chart.MainCashItemSeries?.CashItem as TPOChartCasheItem)?.SplitByBar(HoveredProfile.prevMergeBarIndex, continious: false);
            _chart.RedrawBuffer();
            HoveredProfile.prevMergeBarIndex = -1;
        }
    }

    private void UndoLastMerge(NativeMenuItem item)
    {
        this.UndoLastMerge();
    }

    /// <summary>
    /// The apply-for-all handlers forward to SplitAll, or to the all-profiles ray toggle, ignoring
    /// the menu item.
    /// </summary>
    private void ApplyForAll_Standard(NativeMenuItem item)
    {
        this.SplitAll(TPOChartItemState.Standard);
    }

    private void ApplyForAll_Split(NativeMenuItem item)
    {
        this.SplitAll(TPOChartItemState.Split);
    }

    private void ApplyForAll_StandardAndSplit(NativeMenuItem item)
    {
        this.SplitAll(TPOChartItemState.StandardAndSplit);
    }

    private void ApplyForAll_SplitAndStandard(NativeMenuItem item)
    {
        this.SplitAll(TPOChartItemState.SplitAndStandard);
    }

    private void ApplyForAll_HM(NativeMenuItem item)
    {
        this.TogglePocRayForAllProfiles();
    }
}
