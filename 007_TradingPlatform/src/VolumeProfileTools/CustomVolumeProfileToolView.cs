/*
 * Draws a volume profile inside a rectangle the user places on a price chart, plus a row of
 * in-chart buttons that edit the profile's settings. Draw turns the two placed anchors into four
 * corners, fills the tool area, lets the base class draw the rectangle, then calls DrawProfile.
 * DrawProfile binds to the chart the first time drawing parameters arrive, rebuilds the screen
 * rectangles, and sends a new data request to the CustomProfileDataCacheTool whenever
 * needRecalculation was raised by a move, by creation or by a settings change. It then paints the
 * buttons, a status text, the profile itself, POC and value-area extension lines that run until
 * later price crosses them, and a total label. Chart mouse events reach the buttons only while the
 * tool is selected and its symbol matches the chart instrument.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using Chart = TradingPlatform.PresentationLayer.Renderers.Chart.Chart;

namespace VolumeProfileTools
{
    /// <summary>
    /// Every setting this view reads or writes lives on profileTool, so the buttons act as a second
    /// editor for the same settings object the settings dialog uses.
    /// </summary>
    internal class CustomVolumeProfileToolView : RectangleToolView, 너.너낝
    {
        /// <summary>
        /// The three status strings are filled by Localize and shown by DrawStatus while the data
        /// task waits, loads or returns nothing.
        /// </summary>
        private string waitingText;
        private string loadingText;
        private string emptyText;

        /// <summary>
        /// The item passed to the constructor must be a CustomProfileDataCacheTool; the `as` cast
        /// yields null otherwise, and the event subscription that follows then throws.
        /// </summary>
        private CustomProfileDataCacheTool profileTool;
        private VolumeProfileRenderer volumeProfileRenderer;
        /// <summary>
        /// Set by UpdateRectangles to whichever of the first two screen points lies further left;
        /// rightPointIndex holds the other one.
        /// </summary>
        private int leftPointIndex;
        /// <summary>
        /// Raised by moves, creation and settings changes; the next DrawProfile consumes it and
        /// clears it, so several triggers between frames lead to a single request.
        /// </summary>
        private bool needRecalculation;
        /// <summary>
        /// Passed to the data request together with needRecalculation and cleared at the same time.
        /// </summary>
        private bool reloadRequested;
        /// <summary>
        /// Same as toolRectangle except 5 pixels narrower, which leaves a gap at the right edge.
        /// </summary>
        private RectangleF profileRectangle;
        private RectangleF toolRectangle;
        private readonly 냣.ChartToolMenuButton fieldSelector;
        private readonly 냣.ChartToolSettingButton stepSelector;
        private readonly 냣.ChartToolButton valueAreaToggle;
        private readonly 냣.ChartToolButton pocExtensionToggle;
        private readonly 냣.ChartToolButton vaExtensionToggle;
        private Chart currentChart;
        private readonly 냣.ToolTextLabel statusLabel;
        private readonly 냣.ToolTextLabel totalLabel;

        public override string Title
        {
            get { return g.qf.냴낸(); }
        }

        public SymbolVolumeType SymbolVolumeType
        {
            get => profileTool.SymbolVolumeType;
            set => profileTool.SymbolVolumeType = value;
        }

        /// <summary>
        /// Starts at 1 so that, before UpdateRectangles first runs, the left and right indices
        /// point at two different anchors.
        /// </summary>
        private int rightPointIndex = 1;

        /// <summary>
        /// Wires each button to a handler that writes straight into profileTool; Localize runs last
        /// so the toggles and step selector already exist when their texts are set.
        /// </summary>
        internal CustomVolumeProfileToolView(DataCacheTool lItem) : base(lItem)
        {
            profileTool = lItem as CustomProfileDataCacheTool;
            // The settings event is subscribed before stepSelector is created, which is why
            // UpdateStepText guards against a null selector.
            profileTool.OnSettingsChanged += HandleSettingsChanged;
            volumeProfileRenderer = new VolumeProfileRenderer();
            profileRectangle = new RectangleF();
            toolRectangle = new RectangleF();

            fieldSelector = new 냣.ChartToolMenuButton { MenuItemsFactory = CreateFieldMenuItems };

            // The value-area toggle starts from the stored ShowValueArea flag; the POC and VA
            // toggles get their state later from UpdateControlStates.
            valueAreaToggle = new 냣.ChartToolButton { IsActive = profileTool.MainContentSettings.ShowValueArea };
            valueAreaToggle.낿(OnValueAreaToggled);

            pocExtensionToggle = new 냣.ChartToolButton();
            pocExtensionToggle.낿(OnPocExtensionToggled);

            vaExtensionToggle = new 냣.ChartToolButton();
            vaExtensionToggle.낿(OnVaExtensionToggled);

            stepSelector = new 냣.ChartToolSettingButton
            {
                SettingFactory = CreateStepSettingItem
            };
            // The step selector hands back its value as an object; OnStepChanged only accepts an
            // int.
            stepSelector.낿(new Action<object>(OnStepChanged));

            statusLabel = new 냣.ToolTextLabel();

            totalLabel = new 냣.ToolTextLabel { Alignment = 너.너냊.낒낣낔 };

            Localize();
        }

        /// <summary>
        /// Runs on every frame after the base rectangle is drawn. Order matters here: the chart is
        /// bound, the rectangles are rebuilt, a pending request is sent, and only then are the
        /// controls, status, profile, extension lines and total drawn from the rectangles just
        /// computed.
        /// </summary>
        protected void DrawProfile(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Runs once. It captures the chart from the first non-null parameters, gives it to the
            // step selector and hooks the mouse events that drive the buttons.
            if (currentChart == null && param != null)
            {
                currentChart = param.EvnorixChart;
                stepSelector.Chart = currentChart;
                SubscribeToChart(currentChart);
            }
            // Rebuilt before the null check so the rectangles track the screen points even when no
            // drawing parameters arrive.
            UpdateRectangles(ww);
            if (param == null)
            {
                return;
            }

            // The footprint counts as visible when it overlaps the window horizontally.
            bool isVisibleFootprint = profileRectangle.Left < ww.Rectangle.Right && profileRectangle.Right > ww.Rectangle.Left;

            // Only runs after a trigger. Both flags are cleared afterwards even when the range
            // check below skips the request, so an off-screen range is not requested again until
            // the next move or settings change.
            if (needRecalculation)
            {
                ChartCashItemSeries series = (ChartCashItemSeries)param.MainPriceRenderer.Series;
                // Column 0 of each point is a time in ticks. Taking the left and right indices
                // keeps start before end even when the user drew the rectangle from right to left.
                long start = (long)profileTool.Points[leftPointIndex][0];
                long end = (long)profileTool.Points[rightPointIndex][0];
                if(end >= series.LeftRelativeBorder || isVisibleFootprint) {
                    // Bar indices are floored and clamped to zero. For example, a fractional index
                    // of -2.3 floors to -3 and becomes bar 0, so a start point left of the first
                    // bar maps to the first bar.
                    int startIndex = Math.Max((int)Math.Floor(ww.PointsConverter.GetBarIndex(start)), 0);
                    int endIndex = Math.Max((int)Math.Floor(ww.PointsConverter.GetBarIndex(end)), 0);

                    long startTicks = 0L;
                    long endTicks = 0L;
                    long startTicks1 = 0L;
                    long endTicks1 = 0L;

                    // The requested range runs from the opening time of the left bar to the
                    // closing time of the right bar, so both boundary bars are always included in
                    // full.
                    series.GetTime(startIndex, ref startTicks, ref endTicks);
                    series.GetTime(endIndex, ref startTicks1, ref endTicks1);

                    profileTool.낿(param.Symbol,
                        new DateTime(startTicks, DateTimeKind.Utc),
                        new DateTime(endTicks1, DateTimeKind.Utc),
                        reloadRequested,
                        param.EvnorixChart.Model.CustomTickSize,
                        param.EvnorixChart.Model.SessionsContainer);
                }

                needRecalculation = false;
                reloadRequested = false;
            }
            // When either chart state flag tested here is set, the tool's fill flag is raised and
            // nothing else of the profile is drawn in this frame.
            if (낒냕냕.낒낣넑 || 낒냕냕.낒낣냪)
            {
                profileTool.fill = true;
            }
            else
            {
                profileTool.fill = false;

                // The buttons and the status text are drawn only when the profile overlaps the
                // window horizontally; the profile itself is handed to the renderer whenever a
                // result is loaded.
                if (isVisibleFootprint)
                {
                    UpdateControlStates();

                    // The buttons form one row 8 pixels below the profile. Each button starts 5
                    // pixels right of the one before it and reuses its Y, so they have to be drawn
                    // in this order.
                    if (낒냕낗.CurrentState == SelectionState.Selected)
                    {
                        fieldSelector.낿(gr, (int)profileRectangle.X, (int)profileRectangle.Bottom + 8);
                        valueAreaToggle.낿(gr, fieldSelector.ClientRectangle.Right + 5, fieldSelector.ClientRectangle.Y);
                        pocExtensionToggle.낿(gr, valueAreaToggle.ClientRectangle.Right + 5, valueAreaToggle.ClientRectangle.Y);
                        vaExtensionToggle.낿(gr, pocExtensionToggle.ClientRectangle.Right + 5, pocExtensionToggle.ClientRectangle.Y);
                        stepSelector.낿(gr, vaExtensionToggle.ClientRectangle.Right + 5, vaExtensionToggle.ClientRectangle.Y);
                    }

                    // Only one status is shown at a time, checked in this order: waiting, then
                    // loading, then empty result.
                    if (profileTool.IsTaskWaiting)
                    {
                        DrawStatus(gr, waitingText);
                    }
                    else if (profileTool.IsTaskLoading)
                    {
                        DrawStatus(gr, loadingText);
                    }
                    else if (profileTool.IsTaskResultEmpty)
                    {
                        DrawStatus(gr, emptyText);
                    }
                }

                if (profileTool.TaskWasLoaded)
                {
                    VolumeProfileParameters parameter = new VolumeProfileParameters(profileTool.CurrentCalculationTask.Result, profileTool.CurrentCalculationTask.Result.TimeLeft.Ticks);
                    // The additional footprint has the same size as the main one and sits just to
                    // its left. For example, with X 200 and width 95 it spans pixels 105 to 200.
                    profileTool.AdditionalVolumeProfileFootprint.Rectangle = new Rectangle((int)profileRectangle.X - (int)profileRectangle.Width, (int)profileRectangle.Y, (int)profileRectangle.Width, (int)profileRectangle.Height);
                    parameter.ProfileFootprints.Add(profileTool.AdditionalVolumeProfileFootprint);

                    profileTool.MainVolumeProfileFootprint.Rectangle = new Rectangle((int)profileRectangle.X, (int)profileRectangle.Y, (int)profileRectangle.Width, (int)profileRectangle.Height);
                    parameter.ProfileFootprints.Add(profileTool.MainVolumeProfileFootprint);

                    // The price bounds come from the price column of points 0 and 1 in either
                    // order. They limit both the rendered profile and the total sum below.
                    double min = Math.Min(profileTool.Points[0][1],
                        profileTool.Points[1][1]);
                    double max = Math.Max(profileTool.Points[0][1],
                        profileTool.Points[1][1]);

                    // Intersection data is collected only when at least one of the POC and VA
                    // intersection types is not 낒낣낒; otherwise profileIntersectionInfo stays null
                    // and the extension code below is skipped.
                    var needIntersectionInfos = profileTool.POCIntersectionType != 너.너내.낒낣낒
                                              || profileTool.VAIntersectionType != 너.너내.낒낣낒;

                    ProfileIntersectionInfo profileIntersectionInfo = needIntersectionInfos
                        ? new ProfileIntersectionInfo()
                        : null;

                    var rendererData = new VolumeProfileRendererData(new[] { parameter }, param.Symbol, ww.ClientRectangle, ww.PointsConverter);

                    rendererData.CustomStep = profileTool.CustomStep;
                    rendererData.CustomSymbolTickSize = currentChart.Model.CurrentSymbolTickSize;
                    rendererData.XScale = (int)ww.XScale;
                    rendererData.Chart = param.EvnorixChart;
                    rendererData.FormattedValueProvider = param.formattedValueProvider;
                    rendererData.MinPrice = min;
                    rendererData.MaxPrice = max;
                    rendererData.ProfileIntersectionInfo = profileIntersectionInfo;
                    rendererData.ConsiderExtendingLinesBeyondVisibleZone = true;
                    volumeProfileRenderer.DrawVolumeProfile(rendererData, gr);

                    if (needIntersectionInfos)
                    {
                        // Only extension lines whose price span falls inside the visible price
                        // range FminFloatY to FmaxFloatY are processed further.
                        List<IntersectionInfo> intersections = profileIntersectionInfo.Lines
                            .Where(info => info.Intersect(ww.FminFloatY, ww.FmaxFloatY)).ToList();

                        if (intersections.Count > 0)
                        {
                            Rectangle rectangle = ww.ClientRectangle;
                            PointConverterSettings pointConverterSettings = new PointConverterSettings(true);

                            ChartCashItemSeries charSeries = (ChartCashItemSeries)param.MainPriceRenderer.Series;
                            HistoricalData historicalData = charSeries.CashItem.historicalData;

                            // The search for crossing bars starts at the bar found for the
                            // interval's end time. When that lookup returns a negative index, it
                            // falls back to the last bar, so only the newest bar is checked.
                            double tLeft = historicalData.GetIndexByTime(profileTool.Interval.To.Ticks, SeekOriginHistory.Begin);

                            if (tLeft < 0)
                            {
                                tLeft = historicalData.Count - 1;
                            }

                            // Walks forward bar by bar. Each still-Enabled line whose price lies
                            // within the bar's low-high range ends at that bar's screen X, capped
                            // at the window edge, and becomes Closed. Enabled lines the bar misses
                            // get a provisional end at the window's right edge. The walk stops at
                            // the first bar that leaves no enabled line untouched. For example, if
                            // bar 5 crosses only the POC and bar 8 crosses the VAH, the walk stops
                            // at bar 8.
                            for (int i = (int)tLeft; i < historicalData.Count; i++)
                            {
                                IHistoryItem item = historicalData[i, SeekOriginHistory.Begin];

                                // get high/low price
                                double highPrice = item[PriceType.High];
                                double lowPrice = item[PriceType.Low];

                                bool intersectionNotFound = false;
                                foreach (IntersectionInfo line in intersections)
                                {
                                    if (line.State == POCIntersectionState.Enabled)
                                    {
                                        if (line.Intersect(lowPrice, highPrice))
                                        {
                                            float startBarX = (float)ww.PointsConverter.GetScreenX(item.TicksLeft, pointConverterSettings);

                                            line.IntersectionPoint = new PointF(Math.Min(startBarX, ww.ClientRectangle.Right), line.Rectangle.Y);
                                            line.State = POCIntersectionState.Closed;
                                        }
                                        else
                                        {
                                            line.IntersectionPoint = new PointF(ww.ClientRectangle.Right, line.Rectangle.Y);
                                            intersectionNotFound = true;
                                        }
                                    }
                                }

                                if (!intersectionNotFound)
                                {
                                    break;
                                }
                            }

                            // A line is dropped when the intersection type for its kind is none of
                            // 낒낣낒, 낒낣낭 and 낒낣넌. The two nested tests reduce to that, and the
                            // `continue` skips drawing it.
                            foreach (var line in intersections)
                            {
                                if (line.Type == IntersectionLineTypeState.POC
                                    && profileTool.POCIntersectionType != 너.너내.낒낣낒
                                    && profileTool.POCIntersectionType != 너.너내.낒낣넌
                                || (line.Type == IntersectionLineTypeState.VAH || line.Type == IntersectionLineTypeState.VAL)
                                    && (profileTool.VAIntersectionType != 너.너내.낒낣낒
                                        && profileTool.VAIntersectionType != 너.너내.낒낣넌))
                                {
                                    if (line.Type == IntersectionLineTypeState.POC
                                        && profileTool.POCIntersectionType != 너.너내.낒낣낭
                                        && profileTool.POCIntersectionType != 너.너내.낒낣넌
                                    || (line.Type == IntersectionLineTypeState.VAH || line.Type == IntersectionLineTypeState.VAL)
                                        && (profileTool.VAIntersectionType != 너.너내.낒낣낭
                                            && profileTool.VAIntersectionType != 너.너내.낒낣넌))
                                    {
                                        line.Dispose();
                                        continue;
                                    }
                                }

                                // With 낒낣낭, a line ends at the tool's right edge; with 낒낣넌, at the
                                // window's right edge. Any other value keeps the crossing point
                                // found by the bar walk.
                                if (line.Type == IntersectionLineTypeState.POC)
                                {
                                    if (profileTool.POCIntersectionType == 너.너내.낒낣낭)
                                    {
                                        line.IntersectionPoint = new PointF(Math.Min(toolRectangle.Right, ww.ClientRectangle.Right), line.Rectangle.Y);
                                    }
                                    else if (profileTool.POCIntersectionType == 너.너내.낒낣넌)
                                    {
                                        line.IntersectionPoint = new PointF(ww.ClientRectangle.Right, line.Rectangle.Y);
                                    }
                                }

                                if (line.Type == IntersectionLineTypeState.VAH || line.Type == IntersectionLineTypeState.VAL)
                                {
                                    if (profileTool.VAIntersectionType == 너.너내.낒낣낭)
                                    {
                                        line.IntersectionPoint = new PointF(Math.Min(toolRectangle.Right, ww.ClientRectangle.Right), line.Rectangle.Y);
                                    }
                                    else if (profileTool.VAIntersectionType == 너.너내.낒낣넌)
                                    {
                                        line.IntersectionPoint = new PointF(ww.ClientRectangle.Right, line.Rectangle.Y);
                                    }
                                }

                                DrawIntersectionLine(gr, line, rectangle);
                                // A price marker is added to the chart's pointer list only when
                                // markers are enabled for this kind of line and the marker's
                                // converted value lies strictly inside the visible price range.
                                if ((profileTool.DrawPOCExtensionMarker && line.Type == IntersectionLineTypeState.POC)
                                    || (profileTool.DrawVAExtensionMarkers && (line.Type == IntersectionLineTypeState.VAH || line.Type == IntersectionLineTypeState.VAL)))
                                {
                                    // The marker takes the line's brush, or failing that its pen's
                                    // brush. Either one must be a SolidBrush, or the cast throws.
                                    DrawPricePointer lDrawPricePointer = CreatePricePointer(line.Price, currentChart.mainPriceRenderer.cashSettings.DataType, (SolidBrush)(line.Brush ?? line.Pen.Brush));
                                    if (lDrawPricePointer.priceValue > ww.FminFloatY && lDrawPricePointer.priceValue < ww.FmaxFloatY)
                                    {
                                        param.DrawPointers.Add(lDrawPricePointer);
                                    }
                                }

                                // Every line is disposed once it has been drawn, just as in the
                                // skip path above, so no IntersectionInfo outlives the frame.
                                line.Dispose();
                            }
                        }
                    }


                    // Sums the selected field over the price levels whose key lies within min and
                    // max, with both ends included. Levels outside the tool's price span are left
                    // out even if the result holds them.
                    if (profileTool.ShowTotal)
                    {
                        double totalValue = 0;
                        foreach (var x in parameter.VolumeAnalysisData.PriceLevels)
                        {
                            if (x.Key >= min && x.Key <= max)
                                totalValue += x.Value.GetValue(profileTool.MainContentSettings.Field);
                        }

                        var s = VolumeProfileUtils.낿(totalValue, profileTool.MainContentSettings.Field, param.Symbol, param.formattedValueProvider);

                        if (profileTool.ShowTotalDataType)
                        {
                            totalLabel.Text = (profileTool.MainContentSettings.Field).GetDescription() + g.qf.냬낶() + s;
                        }
                        else
                        {
                            totalLabel.Text = s;
                        }

                        Brush _textTotalBrush;
                        Color _fontTotalColor;

                        // The colours start from the defaults. For Delta and CumulativeDelta, the
                        // sign of the total picks the positive or negative overrides, and a total
                        // of exactly zero keeps the defaults. For example, a total of -120 with
                        // only a custom negative font colour gives that font on the default
                        // background. Every other field uses the general custom colours.
                        _fontTotalColor = profileTool.TotalDefaultFontColor;
                        _textTotalBrush = profileTool.TotalDefaultBackBrush;

                        if (profileTool.MainContentSettings.Field == VolumeAnalysisField.Delta || profileTool.MainContentSettings.Field == VolumeAnalysisField.CumulativeDelta)
                        {
                            if (totalValue > 0)
                            {
                                if (profileTool.UseCustomPositiveTotalFontColor)
                                {
                                    _fontTotalColor = profileTool.TotalPositiveFontColor;
                                }
                                if (profileTool.UseCustomPositiveTotalBackColor)
                                {
                                    _textTotalBrush = profileTool.TotalPositiveBackBrush;
                                }
                            }
                            else if (totalValue < 0)
                            {
                                if (profileTool.UseCustomNegativeTotalFontColor)
                                {
                                    _fontTotalColor = profileTool.TotalNegativeFontColor;
                                }
                                if (profileTool.UseCustomNegativeTotalBackColor)
                                {
                                    _textTotalBrush = profileTool.TotalNegativeBackBrush;
                                }
                            }
                        }
                        else
                        {
                            if (profileTool.UseCustomTotalFontColor)
                            {
                                _fontTotalColor = profileTool.TotalFontColor;
                            }
                            if (profileTool.UseCustomTotalBackColor)
                            {
                                _textTotalBrush = profileTool.TotalBackBrush;
                            }
                        }

                        // With no background brush the total label is not drawn at all. Otherwise
                        // it sits 3 pixels left of the profile and on the same 8-pixel offset as
                        // the button row.
                        if (_textTotalBrush != null)
                        {
                            totalLabel.낿(gr, (int)profileRectangle.X - 3, (int)profileRectangle.Bottom + 8, profileTool.TotalFont, _fontTotalColor, _textTotalBrush);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Builds an indicator pointer for a price in the chart's current scale. In Absolute mode
        /// the price is kept and formatted by the instrument. In Relative mode the position is
        /// converted and the text is the raw value with a suffix. In Log mode the text is the
        /// formatted raw price at a log-converted position. Any other mode gives an empty text at
        /// the unconverted value.
        /// </summary>
        private DrawPricePointer CreatePricePointer(double a,
            ChartCashItemSeriesDataType b, 
            SolidBrush c)
        {
            double _valuePoint = a;
            string _formattedValue = string.Empty;

            switch (b)
            {
                case ChartCashItemSeriesDataType.Absolute:
                    _formattedValue = currentChart.Instrument.FormatPrice(a);
                    break;

                case ChartCashItemSeriesDataType.Relative:
                    _valuePoint = currentChart.mainPriceRenderer.cashSettings.relativeDataConverter.Calculate(a);
                    _formattedValue = a.ToString(g.qf.낭낥()) + g.qf.냶냂();
                    break;

                case ChartCashItemSeriesDataType.Log:
                    _formattedValue = currentChart.Instrument.FormatPrice(a);
                    _valuePoint = currentChart.mainPriceRenderer.cashSettings.logDataConverter.Calculate(a);
                    break;
            }

            return new DrawPricePointer(DrawPricePointerTypeEnum.Indicator, _valuePoint, c, null, _formattedValue);
        }

        /// <summary>
        /// Only a move that ends while the tool is selected triggers a new data request.
        /// </summary>
        public override void ProcessMoveFinish()
        {
            if (낒냕낗.CurrentState == SelectionState.Selected)
            {
                needRecalculation = true;
            }

            base.ProcessMoveFinish();
        }

        /// <summary>
        /// A newly created tool always requests data on its next frame.
        /// </summary>
        public override void OnFinishCreationTool()
        {
            needRecalculation = true;
            base.OnFinishCreationTool();
        }

        /// <summary>
        /// Draws the fill, then the base rectangle, then the profile, so the profile paints over
        /// the other two.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Runs only while the tool still has its two placed anchors, and turns them into four
            // corners. Index 0 keeps the first anchor. Indices 1 and 2 use the second anchor's
            // price raised by 500 ticks, with a tick of 0.25 adding 125, at the second and first
            // anchor's times. Index 3 pairs the second anchor's time with the first anchor's
            // price.
            if (profileTool.Points.Length == 2)
            {
                List<double[]> _listPoints = new List<double[]>();
                _listPoints.Add(new double[2] { profileTool.Points[0][0], profileTool.Points[0][1] }); // Begin
                _listPoints.Add(new double[2] { profileTool.Points[1][0], profileTool.Points[1][1] + profileTool.Symbol.TickSize * 500 }); // End (Top)
                _listPoints.Add(new double[2] { profileTool.Points[0][0], profileTool.Points[1][1] + profileTool.Symbol.TickSize * 500 }); // End (Top)
                _listPoints.Add(new double[2] { profileTool.Points[1][0], profileTool.Points[0][1] }); // Begin

                profileTool.Points = _listPoints.ToArray();

                // The screen point array is resized to four pairs to match the new corner list,
                // then filled from the chart before UpdateRectangles reads indices 2 and 3.
                screenPoints = new int[4][];
                for (int i = 0; i < screenPoints.Length; i++)
                    screenPoints[i] = new int[2];

                UpdateScreenPointsALL(ww, null);
            }

            if (profileTool.FillBrush != null)
            {
                gr.FillRectangle(profileTool.FillBrush, toolRectangle);
            }

            base.Draw(gr, ww, param);

            DrawProfile(gr, ww, param);
        }

        /// <summary>
        /// Passes the theme change on to every button, both labels and the data tool, so they can
        /// refresh their own theme-dependent state.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            fieldSelector.낿();
            valueAreaToggle.낿();
            stepSelector.낿();
            pocExtensionToggle.낿();
            vaExtensionToggle.낿();
            statusLabel.낿();
            totalLabel.낿();
            profileTool.ThemeChanged();
        }

        /// <summary>
        /// The null checks let this run before the buttons exist; the status strings and the step
        /// text are refreshed on every call.
        /// </summary>
        public override void Localize()
        {
            if (valueAreaToggle != null)
            {
                valueAreaToggle.Text = loc.@_(g.qf.냴낦(), null, g.qf.냴낽());
            }
            if (pocExtensionToggle != null)
            {
                pocExtensionToggle.Text = loc.@_(g.qf.냴냵(), null, g.qf.냴낽());
            }
            if (vaExtensionToggle != null)
            {
                vaExtensionToggle.Text = loc.@_(g.qf.냴냚(), null, g.qf.냴낽());
            }
            waitingText = loc.@_(g.qf.냴냇(), null, g.qf.냴낽());
            loadingText = loc.@_(g.qf.냴넁(), null, g.qf.냴낽());
            emptyText = loc.@_(g.qf.냼나(), null, g.qf.냴낽());
            UpdateStepText();

            base.Localize();
        }

        /// <summary>
        /// Removes the mouse handlers; if the chart was never bound, there is nothing to remove.
        /// </summary>
        public override void Dispose()
        {
            UnsubscribeFromChart(currentChart);
            base.Dispose();
        }
        /// <summary>
        /// Schedules a recalculation for the next frame; lState decides whether that request is
        /// sent with the reload flag.
        /// </summary>
        public void 낿(bool lState)
        {
            needRecalculation = true;
            reloadRequested = lState;
        }

        /// <summary>
        /// A settings change always recalculates without the reload flag and refreshes the step
        /// caption, which shows CustomStep.
        /// </summary>
        private void HandleSettingsChanged()
        {
            낿(false);
            UpdateStepText();
        }
        /// <summary>
        /// When the tool is selected, the status goes to the right of the step selector, which
        /// DrawProfile draws just before it. Otherwise it is right-aligned to the profile's right
        /// edge, 7 pixels below its bottom.
        /// </summary>
        private void DrawStatus(Graphics LGr, string text)
        {
            statusLabel.Text = text;
            if (낒냕낗 != null && 낒냕낗.CurrentState == SelectionState.Selected)
            {
                statusLabel.낿(LGr, stepSelector.ClientRectangle.Right + 5, stepSelector.ClientRectangle.Y);
            }
            else
            {
                statusLabel.낿(LGr,
                    (int)profileRectangle.Right
                        - statusLabel.ClientRectangle.Width,
                    (int)profileRectangle.Bottom + 7);
            }
        }
        /// <summary>
        /// While the tool is selected, a point inside any of the five buttons counts as a hit on
        /// the tool, so clicking a button keeps the tool selected. The status and total labels are
        /// not part of this test.
        /// </summary>
        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            if (낒냕낗.CurrentState == SelectionState.Selected)
            {
                if (fieldSelector.ClientRectangle.Contains(x, y))
                {
                    return true;
                }
                else if (valueAreaToggle.ClientRectangle.Contains(x, y))
                {
                    return true;
                }
                else if (pocExtensionToggle.ClientRectangle.Contains(x, y))
                {
                    return true;
                }
                else if (vaExtensionToggle.ClientRectangle.Contains(x, y))
                {
                    return true;
                }
                else if (stepSelector.ClientRectangle.Contains(x, y))
                {
                    return true;
                }
            }
            return base.IsSelectCheck(x, y, screenRect);
        }

        /// <summary>
        /// Computes both rectangles from the current screen points. For example, anchors at x 120
        /// and 220 give a tool width of 100 and a profile width of 95.
        /// </summary>
        private void UpdateRectangles(ChartWindow ww)
        {
            // When both anchors share an x, the left index is 0 and the right index is 1. Anchors
            // at x 300 and 120 give left 1 and right 0.
            leftPointIndex = screenPoints[0][0] > screenPoints[1][0] ? 1 : 0;
            rightPointIndex = screenPoints[0][0] <= screenPoints[1][0] ? 1 : 0;
            int _distance = Math.Abs(screenPoints[leftPointIndex][0] - screenPoints[rightPointIndex][0]);

            float x = _distance - 5; // Reserved space to the right
            float x2 = profileTool.MainContentSettings.Position == default ? _distance - x - 5 : 0;
            // Adds half a tick, in pixels, above and below the price span. For example, a YScale
            // of 40 with a tick of 0.25 gives a margin of 5 pixels, and the rectangle grows by 10.
            int marginShadow = (int)Math.Round(ww.YScale * profileTool.Symbol.TickSize * 0.5);
            // The top edge is the higher of the two corners on the left edge, index 0 with 2 or 1
            // with 3. The height is the vertical gap between the left and right anchors plus both
            // margins.
            toolRectangle = new RectangleF()
            {
                X = (float)(screenPoints[leftPointIndex][0] + x2),
                Y = (float)((screenPoints[leftPointIndex][1] < screenPoints[leftPointIndex + 2][1] ? screenPoints[leftPointIndex][1] : screenPoints[leftPointIndex + 2][1])
                    - marginShadow),
                Height = (float)(Math.Abs(screenPoints[leftPointIndex][1] - screenPoints[rightPointIndex][1])
                    + 2 * marginShadow),
                Width = _distance
            };

            profileRectangle = toolRectangle;
            profileRectangle.Width = x;
        }

        private void UpdateStepText()
        {
            if (stepSelector == null)
            {
                return;
            }

            // Formats the localized caption with the current CustomStep value.
            stepSelector.Text = string.Format(loc.@_(g.qf.냴넏(), null, g.qf.냴낽()), profileTool.CustomStep);
        }


        private void UpdateControlStates()
        {
            // Runs only from DrawProfile after parameters have bound currentChart, so the chart's
            // symbol is available here. The POC and VA toggles appear active whenever their type
            // is not 낒낣낒.
            fieldSelector.Text = VolumeProfileUtils.GetLocalized(profileTool.MainContentSettings.Field, currentChart.Model.Symbol.VolumeType);
            valueAreaToggle.IsActive = profileTool.MainContentSettings.ShowValueArea;
            pocExtensionToggle.IsActive = profileTool.POCIntersectionType != 너.너내.낒낣낒;
            vaExtensionToggle.IsActive = profileTool.VAIntersectionType != 너.너내.낒낣낒;
        }

        /// <summary>
        /// Draws one extension line from the profile's edge, or from the window's left edge when
        /// the profile starts off-screen, to its end point. A line whose own rectangle reaches past
        /// the window's right edge is skipped. Smoothing is turned off while drawing and the
        /// previous mode is restored afterwards.
        /// </summary>
        private void DrawIntersectionLine(Graphics graphics, IntersectionInfo intersection, Rectangle ww)
        {
            if (intersection.Rectangle.Right > ww.Right)
            {
                return;
            }

            var lastMode = graphics.SmoothingMode;
            graphics.SmoothingMode = SmoothingMode.None;

            float left = Math.Max(intersection.Rectangle.Right, ww.Left);

            // A one-pixel line is drawn with its border pen, or failing that its pen. A thicker
            // band is filled and then outlined, with the outline inset by half the pen width.
            if (intersection.Rectangle.Height == 1)
            {
                if (intersection.BorderPen != null)
                {
                    graphics.DrawLine(intersection.BorderPen, left, intersection.Rectangle.Y, intersection.IntersectionPoint.X, intersection.IntersectionPoint.Y);
                }
                else
                {
                    graphics.DrawLine(intersection.Pen, left, intersection.Rectangle.Y, intersection.IntersectionPoint.X, intersection.IntersectionPoint.Y);
                }
            }
            else
            {
                graphics.FillRectangle(intersection.Brush, left, intersection.IntersectionPoint.Y, intersection.IntersectionPoint.X - left, intersection.Rectangle.Height);
                if (intersection.BorderPen != null)
                {
                    graphics.DrawRectangle(intersection.BorderPen, left, intersection.Rectangle.Top + intersection.BorderPen.Width / 2, intersection.IntersectionPoint.X - left, intersection.Rectangle.Height - intersection.BorderPen.Width);
                }
            }

            // The POC, VAH or VAL label, when enabled, is placed so that it ends at the line's end
            // point, with the font sized from the chart's bar width.
            if (intersection.Type == IntersectionLineTypeState.POC
                && profileTool.POCLineLabelInfo.Enabled)
            {
                DrawLabel(graphics, profileTool.POCLineLabelInfo.Brush, profileTool.POCLineLabelInfo.Text, profileTool.POCLineLabelInfo.GetFont(currentChart.BarsWidth, currentChart.BarsWidth), intersection.IntersectionPoint.X, intersection.IntersectionPoint.Y);
            }
            else if ((intersection.Type == IntersectionLineTypeState.VAH && profileTool.VAHLineLabelInfo.Enabled)
                || (intersection.Type == IntersectionLineTypeState.VAL && profileTool.VALLineLabelInfo.Enabled))
            {
                if (intersection.Type == IntersectionLineTypeState.VAH)
                {
                    DrawLabel(graphics, profileTool.VAHLineLabelInfo.Brush, profileTool.VAHLineLabelInfo.Text, profileTool.VAHLineLabelInfo.GetFont(currentChart.BarsWidth, currentChart.BarsWidth), intersection.IntersectionPoint.X, intersection.IntersectionPoint.Y);
                }
                else
                {
                    DrawLabel(graphics, profileTool.VALLineLabelInfo.Brush, profileTool.VALLineLabelInfo.Text, profileTool.VALLineLabelInfo.GetFont(currentChart.BarsWidth, currentChart.BarsWidth), intersection.IntersectionPoint.X, intersection.IntersectionPoint.Y);
                }
            }

            graphics.SmoothingMode = lastMode;
        }

        /// <summary>
        /// Puts the text's bottom-right corner at (x, y). For example, a 40 by 12 text at (500,
        /// 200) is drawn from (460, 188).
        /// </summary>
        private void DrawLabel(Graphics graphics, Brush textBrush, string text, Font font, float x, float y)
        {
            SizeF textSize = graphics.MeasureString(text, font);
            graphics.DrawString(text, font, textBrush, x - textSize.Width, y - textSize.Height);
        }

        /// <summary>
        /// Menu items whose tag is not a VolumeAnalysisField are ignored; otherwise the field is
        /// written straight into the main content settings.
        /// </summary>
        private void OnFieldSelected(NativeMenuItem a)
        {

            VolumeAnalysisField lField;
            if (a.Tag is VolumeAnalysisField)
            {
                lField = (VolumeAnalysisField)a.Tag;
                profileTool.MainContentSettings.Field = lField;
            }
        }

        /// <summary>
        /// An active toggle stores enum value 1 and an inactive one stores 0; the same mapping
        /// applies to the VA toggle below.
        /// </summary>
        private void OnPocExtensionToggled(냣.ChartToolButton a)
        {
            profileTool.POCIntersectionType = (너.너내)(a.IsActive ? 1 : 0);
        }
        private void OnVaExtensionToggled(냣.ChartToolButton a)
        {
            profileTool.VAIntersectionType = (너.너내)(a.IsActive ? 1 : 0);
        }
        private void OnValueAreaToggled(냣.ChartToolButton a)
        {
            profileTool.MainContentSettings.ShowValueArea = a.IsActive;
        }

        /// <summary>
        /// Values that are not an int, or equal the current CustomStep, are ignored. A changed step
        /// triggers a recalculation through HandleSettingsChanged.
        /// </summary>
        private void OnStepChanged(object a)
        {
            if (a is int)
            {
                int result = (int)a;

                if (!result.Equals(profileTool.CustomStep))
                {
                    profileTool.CustomStep = result;
                    HandleSettingsChanged();
                }
            }
        }

        private List<NativeMenuItem> CreateFieldMenuItems()
        {
            // Before the chart is bound, the menu labels use the tool's own volume type instead of
            // the chart symbol's.
            var symbolVolumeType = currentChart == null ? SymbolVolumeType : currentChart.Model.Symbol.VolumeType;

            var items = VolumeProfileUtils.VolumeAnalysisResultItemFieldTypes(false, false, true, false)
                .Select(field => new NativeMenuItem
                {
                    Text = VolumeProfileUtils.GetLocalized(field, symbolVolumeType),
                    Tag = field,
                    Action = OnFieldSelected
                }).ToList();

            return items;
        }

        private SettingItem CreateStepSettingItem()
        {
            // The step setting is found by name in the tool's settings and must be a
            // SettingItemInteger, or the cast below throws. Its separator group is cleared before
            // it is shown in the button.
            var lItem = profileTool.Settings.GetItemByName(g.qf.낭넊()).GetCopy();
            lItem.SeparatorGroup = null;
            ((SettingItemInteger)lItem).UseTradingNumeric = true;

            return lItem;
        }

        /// <summary>
        /// Works on currentChart rather than its argument; DrawProfile passes currentChart, so the
        /// two are the same. The unsubscribe method below does the same.
        /// </summary>
        private void SubscribeToChart(Chart chart)
        {
            if (currentChart == null)
            {
                return;
            }

            currentChart.MouseClick += OnChartMouseClick;
            currentChart.MouseMove += OnChartMouseMove;
            currentChart.MouseDown += OnChartMouseDown;
        }

        private void UnsubscribeFromChart(Chart chart)
        {
            if (currentChart == null)
            {
                return;
            }

            currentChart.MouseClick -= OnChartMouseClick;
            currentChart.MouseMove -= OnChartMouseMove;
            currentChart.MouseDown -= OnChartMouseDown;
        }

        /// <summary>
        /// Each of the three mouse handlers passes the event to all five buttons, but only while
        /// IsInteractive holds.
        /// </summary>
        private void OnChartMouseMove(object _, ChartMouseNativeEventArgs lArgs)
        {

            if (!IsInteractive())
            {
                return;
            }

            fieldSelector.낿(lArgs);
            valueAreaToggle.낿(lArgs);
            ((냣.ChartToolButton)stepSelector).낿(lArgs);
            pocExtensionToggle.낿(lArgs);
            vaExtensionToggle.낿(lArgs);
        }

        private void OnChartMouseDown(object _, ChartMouseNativeEventArgs lArgs)
        {

            if (!IsInteractive())
            {
                return;
            }

            fieldSelector.낭(lArgs);
            valueAreaToggle.낭(lArgs);
            stepSelector.낭(lArgs);
            pocExtensionToggle.낭(lArgs);
            vaExtensionToggle.낭(lArgs);
        }

        private void OnChartMouseClick(object _, ChartMouseNativeEventArgs lArgs)
        {

            if (!IsInteractive())
            {
                return;
            }

            fieldSelector.낒(lArgs);
            valueAreaToggle.낒(lArgs);
            ((냣.ChartToolButton)stepSelector).낒(lArgs);
            pocExtensionToggle.낒(lArgs);
            vaExtensionToggle.낒(lArgs);
        }

        /// <summary>
        /// Interaction needs the chart state flag 낒낣넑 to be clear, the tool to be selected and the
        /// tool's symbol to equal the chart's instrument. Handlers exist only after the chart is
        /// bound, so currentChart is set whenever this runs.
        /// </summary>
        private bool IsInteractive()
        {
            if (낒냕냕.낒낣넑 || 낒냕낗.CurrentState != SelectionState.Selected)
            {
                return false;
            }

            var symbol = dataCacheTool?.Symbol;
            if (symbol == null)
            {
                return false;
            }

            return symbol.Equals(currentChart.Instrument);
        }
    }
}
