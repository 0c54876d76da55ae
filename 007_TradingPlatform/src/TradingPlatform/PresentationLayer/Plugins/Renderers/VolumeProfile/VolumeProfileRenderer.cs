/*
 * Draws volume profile footprints onto a chart with GDI+: for every enabled footprint of every
 * profile it filters the volume analysis data by price, turns prices into screen rows and paints
 * histogram cells, value text, grid lines, side lines, footer totals and value-area borders.
 * DrawVolumeProfile fixes one price step and one row height for all profiles, then calls Render
 * once with the footprint's general settings as a background layer over the whole footprint and
 * once per enabled content column as a foreground layer. Render builds a VolumeProfileLevel per
 * visible row through FillLevel and draws it at once, unless its price is a POC price; those
 * levels are collected and composited by RenderMix after the footprint's columns are done. The
 * scratch rectangles held by the instance are rewritten by Render for each row and read by
 * FillLevel, so rows are processed one at a time and in order.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using VolumeProfileInternals;

public class VolumeProfileRenderer
{
    /// <summary>
    /// Pixels left empty inside a row: the cell loses this at its top and bottom, the label only
    /// once, so a 10-pixel row gives an 8-pixel cell and a 9-pixel label.
    /// </summary>
    private const int VP_Y_GAP = 1;
    /// <summary>
    /// Smallest row height in pixels; a computed step below it is raised to this value and switches
    /// Render into aggregation mode, where several price rows share one screen row.
    /// </summary>
    private const int VP_MIN_REQUIRED_Y_STEP = 3;
    /// <summary>
    /// Pixels added on each side of the chart area to form the horizontal range Render still draws
    /// into, so cells, side lines and value-area borders just outside the visible area are not cut
    /// off at its edge.
    /// </summary>
    private const int LEFT_RIGHT_PADDING = 50;
    /// <summary>
    /// Placed between the localized field name and the formatted total when the data-type label is
    /// shown in a footer.
    /// </summary>
    private const string SEPARATOR = "/";

    
    /// <summary>
    /// Centres the footer total in its box on one line, ending it with an ellipsis when the text is
    /// wider than the column.
    /// </summary>
    private readonly StringFormat totalStringFormat;
    
    /// <summary>
    /// Fallback footer font used when a content setting has no total font of its own.
    /// </summary>
    private readonly Font defaultTotalFont;

    /// <summary>
    /// Scratch rectangle for the current row's cell. Render rewrites its position and width per row
    /// and FillLevel copies it into the level it builds, so it must be set before FillLevel is
    /// called; its height is set once per draw from the row step.
    /// </summary>
    private RectangleF levelRectangle;

    /// <summary>
    /// Copy of the cell rectangle of the last row Render handled, taken at the end of each row.
    /// </summary>
    private RectangleF previousLevelRectangle;

    /// <summary>
    /// Scratch rectangle for the current row's label, positioned per row from the label settings
    /// and copied into each level.
    /// </summary>
    private RectangleF labelRectangle;

    /// <summary>
    /// Scratch rectangle for the footer total; its width, height and position are set each time a
    /// total is drawn.
    /// </summary>
    private RectangleF totalRectangle;

    /// <summary>
    /// Creates the footer string format once for every later draw; the scratch rectangles start
    /// empty except the total box, whose height Render replaces with the measured text height plus
    /// 10 pixels.
    /// </summary>
    public VolumeProfileRenderer()
    {
        this.totalStringFormat = new StringFormat
        {
            Alignment = StringAlignment.Center,
            LineAlignment = StringAlignment.Center,
            Trimming = StringTrimming.EllipsisCharacter,
            FormatFlags = StringFormatFlags.NoWrap
        };
        this.defaultTotalFont = global::TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.UbuntuMedium10;
        this.levelRectangle = default;
        this.previousLevelRectangle = default;
        this.labelRectangle = default;
        this.totalRectangle = new RectangleF { Height = 20f };
    }

    /// <summary>
    /// Draws every enabled footprint of every profile in data onto gr. It fixes one price step and
    /// row height for all profiles, optionally gathers the smallest value across all profiles, then
    /// for each footprint renders the general settings as background, each content column as
    /// foreground, and finally composites the POC rows. Any exception is logged and ends the draw;
    /// the smoothing mode of gr is restored either way.
    /// </summary>
    public void DrawVolumeProfile(VolumeProfileRendererData data, Graphics gr)
    {
        var area = data.Area;
        var chart = data.PointsConverter;
        var xScale = data.XScale;
        var symbol = data.Symbol;
        var footprintValuesFormatter = data.FormattedValueProvider;
        var profiles = data.Parameters;
        var profileIntersectionInfo = data.ProfileIntersectionInfo;
        var imbalanceZoneColorInfo = data.IMBALANCE_ZONE_COLOR_INFO;

        // Stays null for a linear price scale; for log or relative scales it maps a price onto the
        // scale's values before GetScreenY converts it to pixels.
        ChartSeriesDataConverter converter = null;
        if (data.Chart != null)
        {
            if (data.Chart.mainPriceRenderer.cashSettings.DataType == ChartCashItemSeriesDataType.Log)
                converter = data.Chart.mainPriceRenderer.cashSettings.logDataConverter;
            else if (data.Chart.mainPriceRenderer.cashSettings.DataType == ChartCashItemSeriesDataType.Relative)
                converter = data.Chart.mainPriceRenderer.cashSettings.relativeDataConverter;
        }

        // Horizontal drawing range: the area widened by LEFT_RIGHT_PADDING on each side, so an
        // area from 100 to 900 gives 50 to 950.
        var leftRangeX = area.Left - LEFT_RIGHT_PADDING;
        var rightRangeX = area.Right + LEFT_RIGHT_PADDING;
        var windowBottom = area.Bottom;

        // Antialiasing is turned off so one-pixel cells and grid lines fall on whole pixels; the
        // previous mode is put back in the finally block.
        var prevSmoothingMode = gr.SmoothingMode;
        gr.SmoothingMode = SmoothingMode.None;

        try
        {
            // Price step of one row: the custom or symbol tick times the custom step, raised to
            // the symbol's minimum analysis tick when that is set, then times the forced
            // aggregation level. A tick of 0.25 with step 2, minimum 1 and aggregation 3 gives
            // 0.5, then 1, then 3.
            var symbolTickSize = data.CustomSymbolTickSize ?? data.Symbol.TickSize;
            var tickSize = symbolTickSize * data.CustomStep;
            if (!double.IsNaN(symbol.MinVolumeAnalysisTickSize)
                && tickSize < symbol.MinVolumeAnalysisTickSize)
            {
                tickSize = symbol.MinVolumeAnalysisTickSize;
            }

            tickSize = tickSize * data.VolumeAnalysisForcedAggregationLevel;

            // Two prices one step apart whose screen distance becomes the row height; under a log
            // scale they are first put through Revert, since GetScreenY applies the converter's
            // Calculate to them again.
            var testPrice = tickSize * 2;
            var minTestPrice = tickSize;

            if (converter is ChartSeriesLogDataConverter logDataConverter)
            {
                testPrice = logDataConverter.Revert(testPrice);
                minTestPrice = logDataConverter.Revert(minTestPrice);
            }

            // Row height in pixels: the fixed height when one is set, otherwise the rounded screen
            // distance between the two test prices, so a step spanning 12.4 pixels gives 12-pixel
            // rows.
            var yStep = data.FixedPriceRectangeHeight > 0
                            ? data.FixedPriceRectangeHeight
                            : (int)Math.Round(Math.Abs(
                                GetScreenY(minTestPrice, chart, converter, windowBottom)
                                - GetScreenY(testPrice, chart, converter, windowBottom)));

            // When one step spans fewer than VP_MIN_REQUIRED_Y_STEP pixels, rows are drawn at that
            // minimum and Render merges price rows that land on the same screen row; a 1-pixel
            // step becomes 3 pixels with aggregation on.
            var aggregationMode = false;
            if (yStep < VP_MIN_REQUIRED_Y_STEP)
            {
                aggregationMode = true;
                yStep = VP_MIN_REQUIRED_Y_STEP;
            }

            // With UseMinMaxValuesFromAllProfiles, minPrice ends as the smallest MinItem among the
            // filtered results of all enabled footprints, and every pass later uses it as its
            // minimum so colour intensity is comparable across profiles. General settings only
            // count for footprints lying wholly inside the area; content settings count wherever
            // the footprint is.
            var maxPrice = double.MinValue;
            var minPrice = double.MaxValue;
            if (data.UseMinMaxValuesFromAllProfiles)
            {
                foreach (var profile in profiles)
                {
                    foreach (var footprint in profile.ProfileFootprints.Where(x => x.Enable))
                    {
                        // A footprint without content settings is skipped even when its general
                        // settings are enabled; the drawing loop below applies the same test.
                        if (footprint.ContentSettings.Count == 0)
                            continue;

                        var contentSettings = footprint.ContentSettings.Where(x => x.Enabled);

                        if (footprint.GeneralContentSettings.Enabled)
                        {
                            if (area.Contains(footprint.Rectangle))
                            {
                                var generalFilteredResult = FilteredResult.Create(
                                    profile.VolumeAnalysisData,
                                    footprint.GeneralContentSettings.Field,
                                    true,
                                    data.MinPrice,
                                    data.MaxPrice,
                                    data.IncludeEmptyLevels,
                                    tickSize);

                                maxPrice = Math.Max(footprint.GeneralContentSettings.UseCustomMaxValue
                                    ? footprint.GeneralContentSettings.CustomMaxValue
                                    : generalFilteredResult.MaxItem, maxPrice);

                                minPrice = Math.Min(generalFilteredResult.MinItem, minPrice);
                            }
                        }

                        foreach (var contentSetting in contentSettings)
                        {
                            var filteredResult = FilteredResult.Create(
                                profile.VolumeAnalysisData,
                                contentSetting.Field,
                                true,
                                data.MinPrice,
                                data.MaxPrice,
                                data.IncludeEmptyLevels,
                                tickSize);

                            maxPrice = Math.Max(contentSetting.UseCustomMaxValue
                                ? contentSetting.CustomMaxValue
                                : filteredResult.MaxItem, maxPrice);

                            minPrice = Math.Min(filteredResult.MinItem, minPrice);
                        }
                    }
                }
            }

            // The cell leaves a VP_Y_GAP gap above and below, the label only below; with the
            // minimum 3-pixel row the cell is 1 pixel high, which makes VolumeProfileLevel draw
            // lines instead of filled rectangles.
            this.levelRectangle.Height = yStep - VP_Y_GAP - VP_Y_GAP;
            this.labelRectangle.Height = yStep - VP_Y_GAP;

            // Offset from a row's price y to the top of its cell. For a computed step the cell is
            // centred on the price: a 12-pixel step gives 6, so a price at y 200 gets a 10-pixel
            // cell from 194 to 204. A fixed height puts the whole row above the price line.
            var middleCorrectionStep = data.FixedPriceRectangeHeight > 0
                                           ? yStep
                                           : yStep / 2;
            foreach (var profile in profiles)
            {
                foreach (var footprint in profile.ProfileFootprints.Where(x => x.Enable))
                {
                    if (footprint.ContentSettings.Count == 0)
                        continue;

                    // Content columns are laid out left to right from the footprint's left edge;
                    // outputX advances by each column's width and once by the central area.
                    var outputX = footprint.Rectangle.X;
                    var contentSettings = footprint.ContentSettings.Where(x => x.Enabled).ToArray();
                    var totalWidth = footprint.Rectangle.Width;
                    // The central area's width is taken out before splitting, so the columns share
                    // only what is left.
                    if (footprint.WidthCentralArea != null)
                        totalWidth -= (int)footprint.WidthCentralArea;

                    // Integer width per enabled column: a 300-pixel footprint with a 40-pixel
                    // central area and three columns gives 86 each, leaving 2 pixels unused. The
                    // Max with 1 avoids dividing by zero when every content setting is disabled.
                    var outputWidth = totalWidth / Math.Max(contentSettings.Count(), 1);

                    // POC prices of all columns and of the general settings; passes that receive
                    // this list defer every row at these prices to levelsForMixing instead of
                    // drawing it, and RenderMix draws them after all columns.
                    var pocPrices = new List<double>();
                    var filteredResults = new List<FilteredResult>();
                    var levelsForMixing = new List<VolumeProfileLevel>();

                    // Footer offsets for the totals: index 0 gets the tallest total font among the
                    // content columns, index 1 stays 0. The general pass adds up the array, so its
                    // total sits below the column totals; content passes use footer row 0 and
                    // ignore it.
                    var cellToFooterOffset = new int[2];

                    var footprintHeaderFooterMaxHeight = 0;

                    // Filters each column once; results go into filteredResults at the same index
                    // and are reused by the drawing loop below, so both loops must walk
                    // contentSettings in the same order.
                    for (var index = 0; index < contentSettings.Count(); index++)
                    {
                        var contentSetting = contentSettings[index];
                        var filteredResult = FilteredResult.Create(
                            profile.VolumeAnalysisData,
                            contentSetting.Field,
                            true,
                            data.MinPrice,
                            data.MaxPrice,
                            data.IncludeEmptyLevels,
                            tickSize);

                        filteredResults.Add(filteredResult);

                        // The symbol's own tick, not the aggregated step, is used to count the
                        // ticks between the two POCs.
                        pocPrices.AddRange(GetTruePocPrices(filteredResult, contentSetting, symbolTickSize));

                        if (contentSetting.ShowTotalInfo)
                        {
                            footprintHeaderFooterMaxHeight = Math.Max(footprintHeaderFooterMaxHeight, contentSetting.TotalFont.Height);
                        }
                    }

                    cellToFooterOffset[0] = footprintHeaderFooterMaxHeight;

                    // Background pass: the general settings are drawn over the whole footprint
                    // rectangle before the columns, with grid and visualization but without text.
                    if (footprint.GeneralContentSettings.Enabled)
                    {
                        var headerUnvisible = false;

                        var generalFilteredResult = FilteredResult.Create(
                            profile.VolumeAnalysisData,
                            footprint.GeneralContentSettings.Field,
                            true,
                            data.MinPrice,
                            data.MaxPrice,
                            data.IncludeEmptyLevels,
                            tickSize);

                        var maxItem = footprint.GeneralContentSettings.UseCustomMaxValue
                                      ? footprint.GeneralContentSettings.CustomMaxValue
                                      : generalFilteredResult.MaxItem;

                        // Uses the smallest value across all profiles when that option is on, else
                        // this result's own minimum.
                        var minItem = data.UseMinMaxValuesFromAllProfiles ? minPrice : generalFilteredResult.MinItem;

                        pocPrices.AddRange(GetTruePocPrices(generalFilteredResult, footprint.GeneralContentSettings, symbolTickSize));

                        // A footprint wholly left or right of the area is skipped entirely, its
                        // columns and composition included, unless lines may extend beyond the
                        // visible zone; then this pass draws only its extending lines.
                        if (area.Left > footprint.Rectangle.Right || area.Right < footprint.Rectangle.Left)
                        {
                            if (!data.ConsiderExtendingLinesBeyondVisibleZone)
                            {
                                continue;
                            }

                            headerUnvisible = true;
                        }

                        var data1 = new RenderData
                        {
                            FilteredResult = generalFilteredResult,
                            Settings = footprint.GeneralContentSettings,
                            Symbol = symbol,
                            TickSize = tickSize,
                            SymbolTickSize = symbolTickSize,
                            Time = profile.Time,
                            MaxItem = maxItem,
                            MinItem = minItem
                        };

                        // The background pass gets the footprint's central area width, which makes
                        // its levels split around the central area; content passes pass null.
                        var data2 = new DrawData()
                        {
                            Area = area,
                            PointsConverter = chart,
                            XScale = xScale,
                            YStep = middleCorrectionStep,
                            PriceConverter = converter,
                            Rectangle = footprint.Rectangle,
                            RightRangeX = rightRangeX,
                            LeftRangeX = leftRangeX,
                            WindowBottom = windowBottom,
                            FooterDifferentiation = cellToFooterOffset,
                            AggregationMode = aggregationMode,
                            FormattedValueProvider = footprintValuesFormatter,
                            AdditionalCellWidth = footprint.AdditionalCellWidth,
                            CentralAreaWidth = footprint.WidthCentralArea
                        };

                        // Layer Background lets RenderMix tell this pass's levels from the
                        // columns', and footer row 1 puts its total below the column totals.
                        var data3 = new OtherData()
                        {
                            ProfileIntersectionInfo = profileIntersectionInfo,
                            GetCustomStyle = footprint.GetCustomColor,
                            GetSpecificStyle = footprint.GetSpecificForPriceColor,
                            ImbalanceZoneColorInfo = imbalanceZoneColorInfo,
                            Layer = Level.Background,
                            FooterRowIndex = 1,
                            POCPrices = pocPrices,
                            LevelsForMixing = levelsForMixing,
                            ExtendingLinesOnly = headerUnvisible,
                            WithText = false,
                            WithVisualisation = true,
                            WithGrid = true
                        };

                        this.Render(gr, data1, data2, data3);
                    }

                    // This ensures the central area is inserted exactly once, right after the
                    // first content column.
                    var zerothContentSetting = false;

                    // Foreground pass for each content column, in the same order as
                    // filteredResults.
                    for (var index = 0; index < contentSettings.Length; index++)
                    {
                        var contentSetting = contentSettings[index];
                        var filteredResult = filteredResults[index];

                        var maxItem = contentSetting.UseCustomMaxValue
                                        ? contentSetting.CustomMaxValue
                                        : filteredResult.MaxItem;

                        var minItem = data.UseMinMaxValuesFromAllProfiles ? minPrice : filteredResult.MinItem;

                        // The column's own rectangle, spanning the footprint's full height.
                        var rectangle = new Rectangle(outputX, footprint.Rectangle.Y, outputWidth, footprint.Rectangle.Height);
                        
                        var footnotesUnvisible = false;
                        // A column is out of view when it lies wholly left or right of the area.
                        if (area.Left > rectangle.Right || area.Right < rectangle.Left)
                        {
                            footnotesUnvisible = true;
                        }

                        var data1 = new RenderData()
                        {
                            FilteredResult = filteredResult,
                            Settings = contentSetting,
                            Symbol = symbol,
                            TickSize = tickSize,
                            SymbolTickSize = symbolTickSize,
                            Time = profile.Time,
                            MaxItem = maxItem,
                            MinItem = minItem,
                        };

                        var data2 = new DrawData()
                        {
                            Area = area,
                            PointsConverter = chart,
                            XScale = xScale,
                            YStep = middleCorrectionStep,
                            PriceConverter = converter,
                            Rectangle = rectangle,
                            RightRangeX = rightRangeX,
                            LeftRangeX = leftRangeX,
                            WindowBottom = windowBottom,
                            FooterDifferentiation = cellToFooterOffset,
                            AggregationMode = aggregationMode,
                            FormattedValueProvider = footprintValuesFormatter,
                            AdditionalCellWidth = footprint.AdditionalCellWidth,
                            CentralAreaWidth = null,
                        };

                        // With general settings enabled, the columns defer POC rows to RenderMix,
                        // skip the grid, and fill their own cells only when the general
                        // visualization is None; without them, POCPrices is null and each column
                        // draws everything itself.
                        var data3 = new OtherData()
                        {
                            ProfileIntersectionInfo = profileIntersectionInfo,
                            GetCustomStyle = footprint.GetCustomColor,
                            GetSpecificStyle = footprint.GetSpecificForPriceColor,
                            ImbalanceZoneColorInfo = imbalanceZoneColorInfo,
                            Layer = Level.Foreground,
                            FooterRowIndex = 0,
                            POCPrices = footprint.GeneralContentSettings.Enabled
                                            ? pocPrices
                                            : null,
                            LevelsForMixing = levelsForMixing,
                            ExtendingLinesOnly = footnotesUnvisible,
                            WithText = true,
                            WithVisualisation = !footprint.GeneralContentSettings.Enabled
                                                || footprint.GeneralContentSettings.VisualizationMode == VolumeProfileVisualizationMode.None,
                            WithGrid = !footprint.GeneralContentSettings.Enabled
                        };

                        // A column wholly outside the area is drawn only for its extending lines, or
                        // not at all when they may not extend; either way it keeps its place, so the
                        // next columns and the central area stay where they belong.
                        if (!footnotesUnvisible || data.ConsiderExtendingLinesBeyondVisibleZone)
                            this.Render(gr, data1, data2, data3);

                        // The gap for the central area is reserved only when the footprint also
                        // has CentralAreaInfo; then the gap's X and width are written into it.
                        outputX = rectangle.Right;
                        if (footprint.WidthCentralArea != null && !zerothContentSetting && footprint.CentralAreaInfo != null)
                        {
                            footprint.CentralAreaInfo.X = outputX;
                            footprint.CentralAreaInfo.Width = (float)footprint.WidthCentralArea;
                            outputX += (int)((float)footprint.WidthCentralArea);
                            zerothContentSetting = true;
                        }
                    }
                    // Draws the deferred POC rows of this footprint, after all its columns.
                    this.RenderMix(gr, levelsForMixing);
                }
            }
        }
        catch (Exception exception)
        {
            // Any failure ends the whole draw and is only logged, so footprints after the failing
            // one are not drawn.
            Core.Instance.Loggers.Log(exception);
        }
        finally
        {
            gr.SmoothingMode = prevSmoothingMode;
        }
    }

    
    /// <summary>
    /// Draws one profile column. It narrows the rectangle to the histogram width, then for each
    /// data row computes its screen y, bar width and label box, picks colours and fonts, builds a
    /// level through FillLevel and draws it or defers it to the mixing list. After the rows it
    /// draws the grid, the side line with its footer total, and the value-area borders, recording
    /// POC, VAH and VAL lines in the intersection info when asked.
    /// </summary>
    private void Render(
        Graphics graph,
        RenderData level,
        DrawData dd,
        OtherData od)
    {
        var settings = level.Settings;
        var rectangle = dd.Rectangle;
        var result = level.FilteredResult;
        
        var converterOfPrice = dd.PriceConverter;
        
        var pointsConverter = dd.PointsConverter;
        // Narrows the column to WidthOfHistogramPercent of its width unless bars are normalized to
        // it; a right-hand histogram keeps its right edge. A width of 200 at 60 percent gives 120,
        // and for Right the X moves by 80.
        if (settings.VisualizationMode == VolumeProfileVisualizationMode.Histogram && !settings.IsRectangleNormalizedToWidthOfHistogramPercent)
        {
            if (settings.Position == HistogramPosition.Left)
            {
                rectangle.Width *= settings.WidthOfHistogramPercent / 100f;
            }
            else
            {
                
                var num = rectangle.Width * settings.WidthOfHistogramPercent / 100f;
                rectangle.X += rectangle.Width - num;
                rectangle.Width = num;
            }
        }

        // Left edge of the cells; a side line takes the first pixel, so cells start one pixel
        // further right.
        this.levelRectangle.X = rectangle.X;
        if (settings.ShowSideLine)
        {
            this.levelRectangle.X += 1f;
        }

        // Without a value area both bounds are the POC row, so the value-area test below matches
        // only that index.
        var endIndex = result.MaxItemIndex;
        var startIndex = endIndex;
        if (settings.ShowValueArea)
        {
            
            var empty = result.GetValueInPercent(settings.ValueAreaPerc);
            startIndex = empty.BottomPriceIndex;
            endIndex = empty.TopPriceIndex;
        }

        // Returns before drawing anything when either bound lies past the last row; the value-area
        // borders at the end index DataItems with both.
        if (result.DataItems.Count <= endIndex || result.DataItems.Count <= startIndex)
        {
            return;
        }

        
        // Aggregation state: the largest absolute value in the current group of rows sharing a
        // screen row, its index, and the rounded y the group is measured from.
        var aggMaxValue = double.MinValue;
        
        var aggMaxValueIndex = int.MinValue;
        
        var aggNextUniqPricePoint = float.NaN;
        // Grid lines need the pass to allow them, the settings to ask for them, an x scale above 4
        // and cells taller than 3 pixels.
        var displayGrid = od.WithGrid && settings.DrawGrid && dd.XScale > 4 && this.levelRectangle.Height > 3;
        for (var i = 0; i < result.DataItems.Count; i++)
        {
            var index = i;
            
            var item = result.DataItems[index];
            
            var value = item.Item.GetValue(settings.Field);
            
            // Rounded screen y of this row's price, the centre line its cell is placed from.
            var pointDataPrice = (float)Math.Round(
                GetScreenY(item.Price, pointsConverter, converterOfPrice, dd.WindowBottom));
            // Aggregation draws one row per group of prices on the same screen row: rows are
            // skipped while the next row's y is under 1 pixel from the group's y or equal to this
            // row's y, and at the end of a group the row with the largest absolute value is drawn
            // instead. Values 5, -9 and 4 all at y 100, followed by a row at y 103, draw only the
            // -9 row.
            if (dd.AggregationMode)
            {
                if (Math.Abs(value) > aggMaxValue)
                {
                    aggMaxValue = Math.Abs(value);
                    aggMaxValueIndex = index;
                }

                var isLastIteration = index >= result.DataItems.Count - 1;
                var isNextLevelPriceIsNotAgg = false;
                if (float.IsNaN(aggNextUniqPricePoint))
                {
                    aggNextUniqPricePoint = pointDataPrice;
                }

                if (!isLastIteration)
                {
                    var nextItem1 = result.DataItems[index + 1];
                    var nextScreenYMin =
                        (float)Math.Round(
                            GetScreenY(
                                nextItem1.Price,
                                pointsConverter,
                                converterOfPrice,
                                dd.WindowBottom));
                    isNextLevelPriceIsNotAgg = Math.Abs(nextScreenYMin - aggNextUniqPricePoint) >= 1f &&
                                               !(nextScreenYMin == pointDataPrice);
                }

                if (!(isLastIteration | isNextLevelPriceIsNotAgg))
                    continue;

                // Switches to the group's largest row and resets the group; its y becomes the
                // reference for the next group.
                index = aggMaxValueIndex;
                item = result.DataItems[index];
                value = item.Item.GetValue(settings.Field);
                pointDataPrice = (float)Math.Round(
                    GetScreenY(item.Price, pointsConverter, converterOfPrice, dd.WindowBottom));
                aggMaxValue = double.MinValue;
                aggMaxValueIndex = int.MinValue;
                aggNextUniqPricePoint = pointDataPrice;
            }

            // Skips rows whose centre is more than half a cell above the top of the screen, below
            // the area, or outside the column rectangle.
            var num4 = this.levelRectangle.Height / 2f;
            if (pointDataPrice < -num4 || pointDataPrice > dd.Area.Bottom + num4 ||
                pointDataPrice < rectangle.Y - num4 || pointDataPrice > rectangle.Bottom + num4)
                continue;

            // The text is formatted before colouring because Custom colouring may parse it back to
            // a number.
            var text = GetFormattedValue(
                item.Item,
                settings.Field,
                settings.Position,
                level.Symbol,
                dd.FormattedValueProvider);
            float width;
            // Histogram bars are scaled to the pass's MaxItem and capped at the column width, so
            // value -50 with MaxItem 200 on 80 pixels gives a 20-pixel bar; other modes fill the
            // whole width.
            if (settings.VisualizationMode == VolumeProfileVisualizationMode.Histogram)
            {
                
                width = (float)(Math.Abs(value) * rectangle.Width / level.MaxItem);
                if (width > rectangle.Width)
                {
                    width = rectangle.Width;
                }

                // Right-hand bars grow leftwards from the column's right edge, one pixel further
                // in when the side line is drawn there.
                if (settings.Position == HistogramPosition.Right)
                {
                    this.levelRectangle.X = rectangle.Right - width;
                    if (settings.ShowSideLine)
                    {
                        this.levelRectangle.X -= 1f;
                    }
                }
            }
            else
            {
                width = rectangle.Width;
            }

            // The side line takes one pixel of the bar's width.
            if (settings.ShowSideLine)
            {
                width--;
            }

            // Cell top is the price y minus the row offset, rounded to a whole pixel; the label
            // shares this top.
            this.levelRectangle.Y = (float)(int)Math.Round(pointDataPrice - dd.YStep);
            this.labelRectangle.Y = this.levelRectangle.Y;
            this.levelRectangle.Width = width;
            // Labels get the whole column width, not the bar width.
            this.labelRectangle.Width = rectangle.Width;
            // Places the label against the bar, LabelOffset pixels away: Right puts it after the
            // bar's right edge for outside labels on left histograms, otherwise right-aligned to
            // that edge; Left starts it at the bar's left edge, or ends it before that edge for
            // outside labels on right histograms. Any other position starts it at the column's
            // left edge.
            if (settings.LabelPosition == LabelPosition.Right)
            {
                if (settings.LabelToBarPosition == LabelToBarPosition.Outside)
                {
                    if (settings.Position == HistogramPosition.Left)
                    {
                        this.labelRectangle.X = this.levelRectangle.Right + settings.LabelOffset;
                    }
                    else
                    {
                        this.labelRectangle.X = this.levelRectangle.Right - this.labelRectangle.Width - settings.LabelOffset;
                    }
                }
                else
                {
                    this.labelRectangle.X = this.levelRectangle.Right - this.labelRectangle.Width - settings.LabelOffset;
                }
            }
            else if (settings.LabelPosition == LabelPosition.Left)
            {
                if (settings.LabelToBarPosition == LabelToBarPosition.Outside)
                {
                    if (settings.Position == HistogramPosition.Left)
                    {
                        this.labelRectangle.X = this.levelRectangle.X + settings.LabelOffset;
                    }
                    else
                    {
                        this.labelRectangle.X = this.levelRectangle.X - this.labelRectangle.Width - settings.LabelOffset;
                    }
                }
                else
                {
                    this.labelRectangle.X = this.levelRectangle.Left + settings.LabelOffset;
                }
            }
            else
            {
                this.labelRectangle.X = rectangle.X;
            }

            // Inside labels are pulled back so their right edge does not pass the bar's and their
            // left edge does not pass the bar's start. The two histogram sides apply these clamps
            // in opposite order, so on a label wider than the bar the left-edge clamp wins for
            // Left and the right-edge clamp for Right.
            if (settings.LabelToBarPosition == LabelToBarPosition.Inside)
            {
                if (this.labelRectangle.Width > rectangle.Width)
                {
                    this.labelRectangle.X = rectangle.X;
                }
                else if (settings.Position == HistogramPosition.Left)
                {
                    if (this.labelRectangle.Right > this.levelRectangle.Right)
                    {
                        this.labelRectangle.X -= this.labelRectangle.Right - this.levelRectangle.Right;
                    }

                    this.labelRectangle.X = Math.Max(this.levelRectangle.X, this.labelRectangle.X);
                }
                else
                {
                    this.labelRectangle.X = Math.Max(this.levelRectangle.X, this.labelRectangle.X);
                    if (this.labelRectangle.Right > this.levelRectangle.Right)
                    {
                        this.labelRectangle.X -= this.labelRectangle.Right - this.levelRectangle.Right;
                    }
                }
            }

            // Cells starting right of the padded range are not drawn.
            if (this.levelRectangle.Left > dd.RightRangeX)
            {
                continue;
            }

            // A row is in the value area when its index lies between the bounds and the view shows
            // the area.
            var isValueAreaCell = index >= startIndex
                                  && index <= endIndex
                                  && (settings.ValueAreaView == VolumeProfileValueAreaView.FullView
                                      || settings.ValueAreaView == VolumeProfileValueAreaView.AreaOnly);
            // The row is the first POC when its non-zero absolute value equals the result's
            // maximum, and the second POC only when it equals MaxItem2 and the auction POC
            // conditions hold; ties make several rows match.
            var isMaxValue = Math.Abs(value) != 0 && Math.Abs(value).Equals(result.MaxItem);
            var isMaxValue2 = Math.Abs(value) != 0 && Math.Abs(value).Equals(result.MaxItem2) && IsAuctionPocConditionsComplete(result, settings, level.SymbolTickSize);

            Pen customPen;
            Brush fontBrush;
            FontManager textFontManager = null;
            var scalingTextSize = false;

            // Custom colouring asks the footprint's style callback when the profile has a time;
            // without a callback or a time the value-based colours are used.
            if (settings.ColoringMode == VolumeProfileColoringMode.Custom)
            {
                if (od.GetCustomStyle != null && level.Time.HasValue)
                {
                    // With abbreviated-value filtering on, the shown text is parsed back to a
                    // number so the callback filters on the value the user sees; text that does
                    // not parse falls back to the raw value.
                    var value1 = settings.ApplyColoringFiltersForAbbreviateValues
                                     ? double.TryParse(text, out var num1)
                                           ? num1
                                           : value
                                     : value;
                    var style = od.GetCustomStyle(new VolumeAnalysisStyleRequest()
                    {
                        Source = settings.Field,
                        CurrentValue = value1,
                        Time = level.Time.Value,
                        CustomColoringManager = settings.AllowCustomColoringManager ? settings.CUSTOM_CELL_COLOR_MANAGER : null,
                    });
                    customPen = settings.CustomPen;
                    GetColors(isValueAreaCell, style.BackColor, style.TextColor, settings, isMaxValue, isMaxValue2, customPen, out fontBrush);
                }
                else
                {
                    GetColors(value, level.MaxItem, level.MinItem, isValueAreaCell, settings.Field, settings, isMaxValue, isMaxValue2, out customPen, out fontBrush);
                }
            }
            else
            {
                // ByVolume, ByTrades and ByDelta colour the row by that field's value instead of
                // the displayed one, so a Buy column coloured ByDelta picks its colour from the
                // row's delta; ByDataType keeps the displayed field.
                var field = settings.Field;
                if (settings.ColoringMode != VolumeProfileColoringMode.ByDataType)
                {
                    switch (settings.ColoringMode)
                    {
                        case VolumeProfileColoringMode.ByVolume:
                            field = VolumeAnalysisField.Volume;
                            break;
                        case VolumeProfileColoringMode.ByTrades:
                            field = VolumeAnalysisField.Trades;
                            break;
                        case VolumeProfileColoringMode.ByDelta:
                            field = VolumeAnalysisField.Delta;
                            break;
                    }

                    value = item.Item.GetValue(field);
                }

                // A custom maximum replaces the pass's maximum here for colour intensity only.
                var maxItem = settings.UseCustomMaxValue ? settings.CustomMaxValue : level.MaxItem;
                GetColors(value, maxItem, level.MinItem, isValueAreaCell, field, settings, isMaxValue, isMaxValue2, out customPen, out fontBrush);


                // Buy and Sell columns can be recoloured by the bar's imbalance zones, looked up
                // by the profile's time.
                if (settings.Field == VolumeAnalysisField.Buy
                    || settings.Field == VolumeAnalysisField.Sell)
                {
                    if (od.ImbalanceZoneColorInfo != null && level.Time.HasValue)
                    {
                        var ratioInfo = od.ImbalanceZoneColorInfo?.Bars?.TryGetValue(level.Time.Value, out var formulaInfo)
                                            == true
                                            ? formulaInfo
                                            : null;

                        var isMaxValueFinal = isMaxValue && settings.HighlightPOCValue;
                        var isMaxValue2Final = isMaxValue2 && settings.HighlightPOCValue2;

                        var useTextColor = isMaxValue && settings.HighlightPOCValue && settings.UseHighlightPOCValueTextColor;
                        var useTextColor2 = isMaxValue2 && settings.HighlightPOCValue2 && settings.UseHighlightPOCValueTextColor2;

                        if (ratioInfo != null)
                        {
                            // A Buy row inside a high-level zone, or a Sell row inside a low-level
                            // zone, takes the zone's text colour unless a POC text colour applies,
                            // and the zone's font unless it is a highlighted POC; later matching
                            // zones override earlier ones.
                            foreach (var ratio in ratioInfo.Zones)
                            {
                                if ((settings.Field == VolumeAnalysisField.Buy && ratio.Type == ValueAreaType.HIGH_LEVEL) ||
                                    (settings.Field == VolumeAnalysisField.Sell && ratio.Type == ValueAreaType.LOW_LEVEL))
                                {
                                    if (item.Price >= ratio.MinPrice && item.Price <= ratio.MaxPrice)
                                    {
                                        if (ratio.UseTextColor && !useTextColor && !useTextColor2)
                                        {
                                            fontBrush = new SolidBrush(ratio.Color);
                                        }

                                        if (!isMaxValueFinal && !isMaxValue2Final)
                                        {
                                            textFontManager = ratio.FontManager;
                                            scalingTextSize = ratio.UseScalingFont;
                                        }
                                    }
                                }
                            }

                            // On a row at the highest or lowest price that is not a highlighted
                            // POC, an unfinished auction on that side takes precedence over a zero
                            // imbalance; each replaces the text brush and pen only where the
                            // colour info provides them.
                            if (!isMaxValueFinal && !isMaxValue2Final)
                            {
                                if (item.Price == result.HighestPrice || item.Price == result.LowestPrice)
                                {
                                    var maxExtremePrice = item.Price == result.HighestPrice;
                                    var minExtremePrice = item.Price == result.LowestPrice;
                                    if (maxExtremePrice && ratioInfo.HasTopUnfinishedAuction || minExtremePrice && ratioInfo.HasBottomUnfinishedAuction)
                                    {
                                        if (od.ImbalanceZoneColorInfo.UnfinishedActionTextBrush != null)
                                            fontBrush = od.ImbalanceZoneColorInfo.UnfinishedActionTextBrush;
                                        if (od.ImbalanceZoneColorInfo.UnfinishedActionPen != null)
                                            customPen = od.ImbalanceZoneColorInfo.UnfinishedActionPen;
                                    }
                                    else if (IsImbalanceZero(ratioInfo, settings.Field, maxExtremePrice, minExtremePrice))
                                    {
                                        if (od.ImbalanceZoneColorInfo.ZerosTextBrush != null)
                                            fontBrush = od.ImbalanceZoneColorInfo.ZerosTextBrush;
                                        if (od.ImbalanceZoneColorInfo.ZerosPen != null)
                                            customPen = od.ImbalanceZoneColorInfo.ZerosPen;
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // A per-price style, when the footprint has one, overrides the colours chosen above;
            // an empty back colour keeps the current pen's colour.
            if (od.GetSpecificStyle != null)
            {
                var style = od.GetSpecificStyle(item.Price);
                var backColor = style.BackColor.IsEmpty ? customPen.Color : style.BackColor;
                GetColors(isValueAreaCell, backColor, style.TextColor, settings, isMaxValue, isMaxValue2, customPen, out fontBrush);
            }

            // The cell is filled when the settings draw a visualization or a highlighted POC needs
            // its back colour, and only on passes that draw visualization.
            var displayColoredCell = (settings.VisualizationMode != VolumeProfileVisualizationMode.None
                                      || (isMaxValue && settings.HighlightPOCValue && settings.UseHighlightPOCValueBackColor
                                          || isMaxValue2 && settings.HighlightPOCValue2 && settings.UseHighlightPOCValueBackColor2)) && od.WithVisualisation;
            // Rows at a POC price are not drawn here; they go to LevelsForMixing for RenderMix.
            var existsPOC = od.POCPrices != null && od.POCPrices.Any(price => price == item.Price);

            var level1 = this.FillLevel(
                graph,
                result,
                item,
                settings,
                customPen,
                od.ProfileIntersectionInfo,
                od.Layer,
                level.SymbolTickSize,
                isMaxValue,
                isMaxValue2,
                isValueAreaCell,
                displayGrid,
                rectangle,
                dd.CentralAreaWidth);
            // Fill and border are skipped on extending-lines-only passes.
            if (!od.ExtendingLinesOnly && !existsPOC)
            {
                if (displayColoredCell)
                    level1.Render(graph, (Pen)null);
                level1.RenderBorder(graph);
            }

            if (existsPOC)
            {
                od.LevelsForMixing.Add(level1);
            }

            // Only passes that draw text flag levels for it. Within those, operator precedence
            // makes this ShowValue || (ShowLabel && !ExtendingLinesOnly), so values are flagged
            // for text even on extending-lines-only passes.
            level1.WithText = od.WithText && (settings.ShowValue || settings.ShowLabel && !od.ExtendingLinesOnly);
            // Value text box: the whole column width at the cell's top and height.
            var rectangle1 = new Rectangle((int)rectangle.Left, (int)this.levelRectangle.Y, (int)rectangle.Width,
                (int)this.levelRectangle.Height);

            level1.TextRectangle = rectangle1;
            level1.LabelRectangle = this.labelRectangle;
            Font font = null;
            // A zone font manager wins over the settings; it gives its fixed font unless scaling
            // is on or it has none, and otherwise a font sized to the text box.
            if (textFontManager != null)
            {
                if (!scalingTextSize && textFontManager.RawFont != null)
                {
                    font = textFontManager.RawFont;
                }
                else
                {
                    font = textFontManager.GetFont(rectangle1.Width, rectangle1.Height);
                }
            }
            else
            {
                // Without a zone font, a highlighted first POC uses the max-value font manager and
                // other rows the value one, sized to the text box when UseScalingFont is set.
                var manager = isMaxValue && settings.HighlightPOCValue
                    ? settings.maxValueFontManager
                    : settings.valueFontManager;

                font = settings.UseScalingFont ? manager.GetFont(rectangle1.Width, rectangle1.Height) : manager.RawFont;
            }

            level1.FormattedValue = text;
            level1.Font = font;
            level1.TextBrush = fontBrush;
            level1.ShowValue = settings.ShowValue;
            level1.ShowLabel = settings.ShowLabel;
            level1.StringFormat = settings.StringFormat;
            level1.LabelPosition = settings.LabelPosition;


            // POC rows get their text from RenderMix, where the background level can override font
            // and colour.
            if (!existsPOC)
            {
                level1.Render(graph, (Font)null, (Brush)null);
            }

            this.previousLevelRectangle = this.levelRectangle;
        }

        // Column grid: vertical lines at both edges and every AdditionalCellWidth pixels, plus one
        // horizontal line per price step, only for columns overlapping the area horizontally.
        if (displayGrid && !od.ExtendingLinesOnly)
        {
            if (dd.Area.Left < rectangle.Right)
            {
                if (dd.Area.Right > rectangle.Left)
                {
                    // Lowest point of the level
                    var dataLowest = Math.Min(dd.Area.Bottom, (int)(pointsConverter.GetScreenY(result.LowestPrice) + dd.YStep));

                    // Highest point of the level
                    var dataHighest = Math.Max(dd.Area.Top, (int)pointsConverter.GetScreenY(result.HighestPrice) - dd.YStep);

                    // Vertical lines run from the lowest row's bottom to the highest row's top,
                    // clamped to the area.
                    var x = rectangle.Left;
                    graph.DrawLine(settings.GridPen, x, dataLowest, x, dataHighest);
                    graph.DrawLine(settings.GridPen, rectangle.Right, dataLowest, rectangle.Right, dataHighest);

                    if (dd.AdditionalCellWidth > 0)
                    {
                        var numAddCells = (int)(rectangle.Width / dd.AdditionalCellWidth);
                        for (var i = 1; i <= numAddCells; i++)
                        {
                            x += dd.AdditionalCellWidth;
                            graph.DrawLine(settings.GridPen, x, dataLowest, x, dataHighest);
                        }
                    }
                    
                    // Horizontal lines start at the first row priced above the price at the
                    // column's top, or at the highest price when that is not above it.
                    var dataPrice = pointsConverter.GetDataY(rectangle.Top);
                    if (result.HighestPrice > dataPrice)
                    {
                        dataPrice = result.DataItems.First(dataItem => dataItem.Price > dataPrice).Price;
                    }
                    else
                    {
                        dataPrice = result.HighestPrice;
                    }

                    // Lines step down one price step at a time from that row's top edge and stop
                    // once past the top of the row one step below the lowest price, or past the
                    // column bottom.
                    var startYScreen = (int)Math.Round(
                        GetScreenY(dataPrice, pointsConverter, converterOfPrice, dd.WindowBottom) - dd.YStep);

                    var endYScreen = (int)Math.Min(
                        (int)Math.Round(
                            GetScreenY(result.LowestPrice - level.TickSize, pointsConverter, converterOfPrice, dd.WindowBottom)
                            - dd.YStep),
                        rectangle.Bottom);

                    var startXScreen = (int)Math.Max(dd.Area.Left, rectangle.X);
                    var endXScreen = (int)Math.Min(dd.Area.Right, rectangle.Right);
                    while (startYScreen <= endYScreen)
                    {
                        graph.DrawLine(settings.GridPen, startXScreen, startYScreen, endXScreen, startYScreen);
                        dataPrice -= level.TickSize;
                        startYScreen = (int)Math.Round(
                            GetScreenY(dataPrice, pointsConverter, converterOfPrice, dd.WindowBottom) - dd.YStep) - 1;
                    }
                }
            }
        }

        if (!od.ExtendingLinesOnly)
        {
            // Side line and footer total are drawn only outside extending-lines-only passes.
            if (settings.ShowSideLine || settings.ShowTotalInfo && settings.AllowTotal)
            {
                // The side line's pen follows the colouring mode; for delta its sign comes from
                // the column total.
                var borderColor = this.GetPen(settings, result.Total);
                // The side line sits on the column edge the histogram grows from.
                var histogramPoint = settings.Position == HistogramPosition.Left
                    ? rectangle.Left
                    : rectangle.Right;
                // Returns when that edge is outside the padded range, which skips the value-area
                // borders as well.
                if (histogramPoint < dd.LeftRangeX || histogramPoint > dd.RightRangeX)
                    return;

                // The side line spans from the highest row's top to the lowest row's bottom, one
                // pixel inside each.
                var yStart = (float)GetScreenY(result.HighestPrice, pointsConverter, converterOfPrice, dd.WindowBottom) - dd.YStep + 1f;
                var yEnd = (float)GetScreenY(result.LowestPrice, pointsConverter, converterOfPrice, dd.WindowBottom) + dd.YStep - 1;

                // A start above the screen is clamped to 0; a start below the area or column ends
                // the method, value-area borders included.
                if (yStart < 0)
                {
                    yStart = 0;
                }
                else if (yStart > dd.Area.Bottom || yStart > rectangle.Bottom)
                {
                    return;
                }

                // The end is clamped to the higher of the area bottom and column bottom, whichever
                // is smaller in y.
                var yMaxEnd = Math.Min((float)dd.Area.Bottom, rectangle.Bottom);
                if (yEnd > yMaxEnd)
                {
                    yEnd = yMaxEnd;
                }

                if (settings.ShowSideLine)
                {
                    if (yEnd > 0)
                    {
                        graph.DrawLine(borderColor, histogramPoint, yStart, histogramPoint, yEnd);
                    }
                }

                if (settings.ShowTotalInfo && settings.AllowTotal)
                {
                    var str = string.Empty;
                    var font = settings.TotalFont ?? this.defaultTotalFont;
                    if (settings.ShowDataTypeLabel)
                    {
                        str = VolumeProfileUtils.GetLocalized(settings.Field) +
                              SEPARATOR;
                    }

                    // Total text: the localized field name and SEPARATOR when the data-type label
                    // is on, then the formatted total.
                    str += VolumeProfileUtils.FormatValue(result.Total, settings.Field, level.Symbol, dd.FormattedValueProvider);

                    var contentForText = graph.MeasureString(str, font);

                    // The total starts one pixel below the side line's end; the general pass, with
                    // footer row 1, adds all footer offsets and so sits below the tallest column
                    // total.
                    var yStartTotal = (int)yEnd + 1;
                    Brush fontBrush;
                    if(od.FooterRowIndex > 0)
                    {
                        foreach (var item in dd.FooterDifferentiation)
                        {
                            yStartTotal += item;
                        }
                    }

                    this.totalRectangle.Width = rectangle.Width;
                    // Box height is the measured text height plus 10 pixels.
                    this.totalRectangle.Height = contentForText.Height + 10f;
                    this.totalRectangle.Y = yStartTotal;
                    // The box hangs from the side-line edge into the column.
                    this.totalRectangle.X = settings.Position == HistogramPosition.Left
                                   ? histogramPoint
                                   : histogramPoint - this.totalRectangle.Width;

                    fontBrush = settings.FontBrush;
                    // Delta and cumulative delta totals take positive or negative colours by sign,
                    // with zero keeping the default; other fields use the custom total colours,
                    // and their back colour is drawn only when the custom font colour is on too.
                    if (settings.Field == VolumeAnalysisField.Delta || settings.Field == VolumeAnalysisField.CumulativeDelta)
                    {
                        if (result.Total > 0)
                        {
                            if (settings.UseCustomPositiveTotalFontColor)
                            {
                                fontBrush = settings.TotalPositiveFontBrush;
                            }

                            if (settings.UseCustomPositiveTotalBackColor)
                            {
                                graph.FillRectangle(settings.TotalPositiveBackBrush, this.totalRectangle);
                            }
                        }
                        else if (result.Total < 0)
                        {
                            if (settings.UseCustomNegativeTotalFontColor)
                            {
                                fontBrush = settings.TotalNegativeFontBrush;
                            }

                            if (settings.UseCustomNegativeTotalBackColor)
                            {
                                graph.FillRectangle(settings.TotalNegativeBackBrush, this.totalRectangle);
                            }
                        }
                    }
                    else if (settings.UseCustomTotalFontColor)
                    {
                        fontBrush = settings.TotalFontBrush;
                        if (settings.UseCustomTotalBackColor)
                        {
                            graph.FillRectangle(settings.TotalBackBrush, this.totalRectangle);
                        }
                    }

                    graph.DrawString(str, font, fontBrush, this.totalRectangle, this.totalStringFormat);
                }
            }
        }

        // Value-area borders run between the column edges clipped to the padded range, along the
        // outer edges of the top and bottom value-area rows.
        if (od.WithVisualisation && settings.ShowValueArea)
        {
            var x1 = Math.Max(rectangle.X, (float)dd.LeftRangeX);
            var x2 = Math.Min(rectangle.Right, (float)dd.RightRangeX);
            // endIndex is the upper bound and startIndex the lower, so y1 is the upper border and
            // y2 the lower.
            var dataItem1 = result.DataItems[endIndex];
            var dataItem2 = result.DataItems[startIndex];
            var y1 = (float)GetScreenY(dataItem1.Price, pointsConverter, converterOfPrice, dd.WindowBottom);
            var y2 = (float)GetScreenY(dataItem2.Price, pointsConverter, converterOfPrice, dd.WindowBottom);
            y2 += this.levelRectangle.Height / 2f;
            y1 -= this.levelRectangle.Height / 2f;
            // Borders need the value area to overlap the column vertically and borders to be
            // enabled; each line must also lie inside the column. Intersection info is recorded
            // even on extending-lines-only passes, which only skip the drawing.
            if (rectangle.Y < y2 && rectangle.Bottom > y1 && settings.ShowValueAreaBorders)
            {
                if (y2 < rectangle.Bottom)
                {
                    if (od.ProfileIntersectionInfo != null && settings.EnabledPOCAndVAIntersectionInfo)
                    {
                        od.ProfileIntersectionInfo.VAL.Add(new IntersectionInfo()
                        {
                            Type = IntersectionLineTypeState.VAL,
                            Rectangle = new RectangleF(rectangle.X, y2, rectangle.Right - rectangle.X, 1f),
                            Price = dataItem2.Price,
                            Pen = settings.ValueAreaVALBordersPen
                        });
                    }

                    if (!od.ExtendingLinesOnly)
                    {
                        graph.DrawLine(settings.ValueAreaVALBordersPen, x1, y2, x2, y2);
                    }
                }

                if (y1 > rectangle.Top)
                {
                    if (od.ProfileIntersectionInfo != null && settings.EnabledPOCAndVAIntersectionInfo)
                    {
                        od.ProfileIntersectionInfo.VAH.Add(new IntersectionInfo()
                        {
                            Type = IntersectionLineTypeState.VAH,
                            Rectangle = new RectangleF(rectangle.X, y1, rectangle.Right - rectangle.X, 1f),
                            Price = dataItem1.Price,
                            Pen = settings.ValueAreaVAHBordersPen
                        });
                    }

                    if (!od.ExtendingLinesOnly)
                    {
                        graph.DrawLine(settings.ValueAreaVAHBordersPen, x1, y1, x2, y1);
                    }
                }
            }
        }
    }

    
    /// <summary>
    /// Builds the level for the current row, carrying flags for POC fill, font, text colour and
    /// border plus its fill and border pens; a highlighted first POC is also added to the
    /// intersection info. Ratio rows that are not highlighted POCs come back as a RatioProfileLevel
    /// split by buy percentage. Either way the returned level holds its own clone of the fill pen.
    /// </summary>
    private VolumeProfileLevel FillLevel(
        Graphics graph,
        FilteredResult result,
        FilteredItem level,
        VolumeProfileContentSettings settings,
        Pen currentPen,
        ProfileIntersectionInfo intersectionInfo,
        Level layer,
        double symbolTickSize,
        bool isPoC,
        bool isPoC2,
        bool isValueAreaCell,
        bool displayGrid,
        RectangleF area,
        float? centralAreaWidth)
    {
        // The level takes a copy of levelRectangle as it is now; with the grid on, AdditionalWidth
        // is the grid pen width, used to inset borders of a split level.
        var result1 = new VolumeProfileLevel
        {
            Price = level.Price,
            Rectangle = this.levelRectangle,
            Area = area,
            Layer = layer,
            AdditionalWidth = displayGrid ? settings.GridPen.Width : 0f,
            CentralAreaWidth = centralAreaWidth
        };

        var flag1 = isPoC && settings.HighlightPOCValue;
        if (flag1)
        {
            if (settings.UseHighlightPOCValueBackColor)
            {
                // The cloned POC back pen becomes the fill pen and is also stored in the
                // intersection entry.
                currentPen = (Pen)settings.MaxBackPen.Clone();
            }

            // Info of intersection current cell

            if (intersectionInfo != null && settings.EnabledPOCAndVAIntersectionInfo)
            {
                intersectionInfo.POC.Add(new IntersectionInfo()
                {
                    Type = IntersectionLineTypeState.POC,
                    Rectangle = this.levelRectangle,
                    Price = level.Price,
                    Pen = currentPen,
                    Brush = (Brush)settings.POCBackBrush.Clone(),
                    BorderPen =  settings.POCBorderLineOptions.Enabled ? settings.PocBorderPen: null
                });
            }
        }

        result1.IsVisulisationNone = settings.VisualizationMode == VolumeProfileVisualizationMode.None;
        result1.IsPOCBackground = flag1 && settings.UseHighlightPOCValueBackColor;
        result1.IsPOCTextFont = flag1;
        result1.IsPOCTextColor = flag1 && settings.UseHighlightPOCValueTextColor;
        result1.IsPOCBorder = flag1 && settings.POCBorderLineOptions.Enabled;

        // Second-POC flags are added to the first's; its back pen replaces the fill pen when used,
        // so a row highlighted as both fills with the second pen.
        var flag2 = isPoC2 && settings.HighlightPOCValue2;
        if (flag2 && settings.UseHighlightPOCValueBackColor2)
        {
            currentPen = settings.POCBackPen2;
        }

        result1.IsPOCBackground |= flag2 && settings.UseHighlightPOCValueBackColor2;
        result1.IsPOCTextColor |= flag2 && settings.UseHighlightPOCValueTextColor2;
        result1.IsPOCBorder |= flag2 && settings.POCBorderLineOptions2.Enabled;

        // Ratio rows split the cell by BuyPercent: on 100 pixels with 30 percent buy, buy gets 30
        // and sell 70. Left histograms put buy first; Right ones put sell at X to X+70 and buy at
        // X+70 to X+100. Colours drop to 30 percent alpha when the value area is shown without a
        // grid.
        if (settings.Field == VolumeAnalysisField.Ratio && !flag1 && !flag2)
        {
            var val1 = this.levelRectangle.Width
                       * (float)level.Item.GetValue(VolumeAnalysisField.BuyPercent)
                       / 100f;
            var val2 = this.levelRectangle.Width - val1;
            var num1 = settings.Position == HistogramPosition.Right ? val2 : 0f;
            var num2 = settings.Position == HistogramPosition.Right ? val1 : 0f;
            var deltaPositiveColor = !displayGrid && settings.ShowValueArea
                ? GetColorWithOpacity(settings.DeltaPositiveColor, 0.3)
                : settings.DeltaPositiveColor;
            var deltaNegativeColor = !displayGrid && settings.ShowValueArea
                ? GetColorWithOpacity(settings.DeltaNegativeColor, 0.3)
                : settings.DeltaNegativeColor;
            return new RatioProfileLevel
            {
                Price = level.Price,
                Rectangle = this.levelRectangle,
                Area = area,
                Layer = layer,
                LeftPart = new RectangleF((this.levelRectangle.X + num1), this.levelRectangle.Y, val1, this.levelRectangle.Height),
                RightPart = new RectangleF((this.levelRectangle.X + val1 - num2), this.levelRectangle.Y, val2, this.levelRectangle.Height),
                BuyColor = deltaPositiveColor,
                SellColor = deltaNegativeColor,
                Pen = (Pen)currentPen.Clone()
            };
        }

        // A border pen is chosen only for coloured visualizations or highlighted POCs: the first
        // POC's border, then the second's, then the plain border; otherwise BorderPen stays unset
        // and RenderBorder draws nothing.
        if (settings.VisualizationMode != VolumeProfileVisualizationMode.None && settings.ColoringMode != VolumeProfileColoringMode.None ||
            (isPoC && settings.HighlightPOCValue || isPoC2 && settings.HighlightPOCValue2))
        {
            result1.BorderPen = null;
            if (flag1 && settings.POCBorderLineOptions.Enabled)
            {
                result1.BorderPen = settings.PocBorderPen;
            }
            else if (flag2 && settings.POCBorderLineOptions2.Enabled)
            {
                result1.BorderPen = settings.PocBorderPen2;
            }
            else if (settings.BorderLineOptions.Enabled)
            {
                result1.BorderPen = settings.BorderPen;
            }
        }

        result1.Pen = (Pen)currentPen.Clone();

        return result1;
    }

    
    /// <summary>
    /// Composites deferred POC rows price by price. The background level's fill is drawn when it is
    /// a POC fill, or when no column has one and it shows a visualization; otherwise each column
    /// draws its own fill, or fills with the background's pen when the background shows one. Column
    /// texts take the background's POC font and colour when set, and the border comes from the
    /// background when it is a POC border, else from each column.
    /// </summary>
    private void RenderMix(Graphics graph, List<VolumeProfileLevel> levels)
    {
        // Grouping by exact price pairs the background level with the column levels of the same
        // row.
        foreach (var grouping in levels.GroupBy(x => x.Price))
        {
            var level = grouping.FirstOrDefault(x => x.Layer == Level.Background);
            var items = grouping.Where(x => x.Layer == Level.Foreground).ToArray();
            // Prices without a background level, such as rows deferred only by columns, are not
            // drawn at all.
            if (level == null)
                continue;

            var isPocBackgroundExists = items.Any(x => x.IsPOCBackground);
            if (level.IsPOCBackground || (!isPocBackgroundExists && !level.IsVisulisationNone))
            {
                level.Render(graph, (Pen)null);
            }
            else
            {
                foreach (var visualizationMix in items)
                {
                    if (visualizationMix.IsPOCBackground || (!visualizationMix.IsVisulisationNone && level.IsVisulisationNone))
                    {
                        visualizationMix.Render(graph, (Pen)null);
                    }
                    else if (!level.IsVisulisationNone)
                    {
                        visualizationMix.Render(graph, level.Pen);
                    }
                }
            }

            if (level.IsPOCTextFont || level.IsPOCTextColor)
            {
                Font font = level.IsPOCTextFont ? level.Font : null;
                Brush textBrush = level.IsPOCTextColor ? level.TextBrush : null;
                foreach (var visualizationMix in items)
                {
                    visualizationMix.Render(graph, font, textBrush);
                }
            }
            else
            {
                foreach (var visualizationMix in items)
                {
                    visualizationMix.Render(graph, (Font)null, (Brush)null);
                }
            }

            if (level.IsPOCBorder)
            {
                level.RenderBorder(graph);
            }
            else
            {
                foreach (var visualizationMix in items)
                {
                    visualizationMix.RenderBorder(graph);
                }
            }
        }
    }

    
    /// <summary>
    /// Formats a row's value for display. Ratio rows join buy and sell with " / ", buy first for
    /// left histograms and sell first for right ones, so 120 buy and 80 sell show as "120 / 80" or
    /// "80 / 120"; any other position gives an empty string. Other fields use their own value.
    /// </summary>
    private string GetFormattedValue(
        VolumeAnalysisItem item,
        VolumeAnalysisField field,
        HistogramPosition position,
        Symbol symbol,
        IFormattedValueProvider footprintValuesFormatter)
    {
        if (field == VolumeAnalysisField.Ratio)
        {
            
            var str =
                VolumeProfileUtils.FormatValue(item.GetValue(VolumeAnalysisField.Buy),
                                      VolumeAnalysisField.Buy,
                                      symbol,
                                      footprintValuesFormatter);

            var formattedValue =
                VolumeProfileUtils.FormatValue(item.GetValue(VolumeAnalysisField.Sell),
                                      VolumeAnalysisField.Sell,
                                      symbol,
                                      footprintValuesFormatter);

            if (position == HistogramPosition.Left)
            {
                return $"{str}" + " / " + $"{formattedValue}";
            }

            if (position == HistogramPosition.Right)
            {
                return $"{formattedValue}" + " / " + $"{str}";
            }
        }
        else
        {
            return VolumeProfileUtils.FormatValue(item.GetValue(field), field, symbol, footprintValuesFormatter);
        }

        return string.Empty;
    }

    
    /// <summary>
    /// Converts a price to screen y, first mapping it through the log or relative converter when
    /// one is given.
    /// </summary>
    private double GetScreenY(double price, IPointsConverter pointsConverter, ChartSeriesDataConverter converter,
        int windowBottom)
    {
        var price1 = price;
        if (converter != null)
        {
            price1 = converter.Calculate(price);
        }

        return pointsConverter.GetScreenYFast(price1, windowBottom);
    }

    
    /// <summary>
    /// Decides whether the second-largest row counts as a second POC: both indices must point at
    /// rows, its value may not fall below the maximum by more than the allowed percentage, and it
    /// must lie at least the minimum number of ticks from the first POC. Maximum 200 and second 150
    /// deviate 25 percent and fail a 20 percent limit; prices 101 and 100.5 with tick 0.25 are 2
    /// ticks apart.
    /// </summary>
    private bool IsAuctionPocConditionsComplete(FilteredResult result, VolumeProfileContentSettings settings, double tickSize)
    {
        if (result.MaxItemIndex >= result.DataItems.Count
            || result.MaxItemIndex < 0
            || result.MaxItemIndex2 >= result.DataItems.Count
            || result.MaxItemIndex2 < 0)
        {
            return false;
        }

        // A limit of 0 or below turns the deviation check off.
        if (settings.MaximumAllowedDeviationFromPOCPercent > 0
            && 100D - result.MaxItem2 / result.MaxItem * 100D > settings.MaximumAllowedDeviationFromPOCPercent)
        {
            return false;
        }

        var count = Math.Abs(result.DataItems[result.MaxItemIndex].Price - result.DataItems[result.MaxItemIndex2].Price) / tickSize;

        // A minimum of 1 tick or less turns the distance check off.
        if (settings.MinimumDeviationPOCTicks > 1
            && count < settings.MinimumDeviationPOCTicks)
        {
            return false;
        }

        return true;
    }

    
    /// <summary>
    /// Returns the price of every row whose field value equals the first POC's value and, when the
    /// second POC qualifies, of every row equal to its value, so tied rows all count. A price
    /// matching both appears twice; an empty list means neither POC is valid.
    /// </summary>
    private List<double> GetTruePocPrices(
        FilteredResult result,
        VolumeProfileContentSettings settings,
        double tickSize)
    {
        var list = new List<double>();

        var showPoc1 = result.MaxItemIndex < result.DataItems.Count && result.MaxItemIndex >= 0;
        var showPoc2 = IsAuctionPocConditionsComplete(result, settings, tickSize);

        if (!showPoc1 && !showPoc2)
        {
            return list;
        }

        var poc1Value = 0d;
        var poc2Value = 0d;

        if (showPoc1)
        {
            var dataItem = result.DataItems[result.MaxItemIndex];
            poc1Value = dataItem.Item.GetValue(settings.Field);
        }

        if (showPoc2)
        {
            var dataItem = result.DataItems[result.MaxItemIndex2];
            poc2Value = dataItem.Item.GetValue(settings.Field);
        }

        foreach (var dataItem in result.DataItems)
        {
            var value = dataItem.Item.GetValue(settings.Field);

            if (showPoc1 && value == poc1Value)
            {
                list.Add(dataItem.Price);
            }

            if (showPoc2 && value == poc2Value)
            {
                list.Add(dataItem.Price);
            }
        }

        return list;
    }

    
    /// <summary>
    /// Reports whether an extreme-price row is a zero-imbalance cell for this column: at the
    /// highest price a TOP zero applies to the Buy column and a BOTTOM zero to the Sell column, and
    /// BottomZero works the same way at the lowest price.
    /// </summary>
    private bool IsImbalanceZero(RatioInfo ratioInfo, VolumeAnalysisField field, bool isMaxExtremePrice,
        bool isMinExtremePrice)
    {
        var isBuyField = field == VolumeAnalysisField.Buy;
        var isSellField = field == VolumeAnalysisField.Sell;

        return ((ratioInfo.TopZero == ZeroValue.TOP && isBuyField && isMaxExtremePrice)
                || (ratioInfo.TopZero == ZeroValue.BOTTOM && isSellField && isMaxExtremePrice)
                || (ratioInfo.BottomZero == ZeroValue.TOP && isBuyField && isMinExtremePrice)
                || (ratioInfo.BottomZero == ZeroValue.BOTTOM && isSellField && isMinExtremePrice));
    }

    
    /// <summary>
    /// Colours a row from its value: takes the colour for the field's data type, fades it between
    /// minValue and maxValue in Intensity mode, then lets the other overload apply value-area and
    /// POC rules. The out pen is always settings.CustomPen recoloured in place, so its colour holds
    /// only until the next row changes it.
    /// </summary>
    private void GetColors(double value, double maxValue, double minValue, bool isValueAreaCell,
        VolumeAnalysisField field,
        VolumeProfileContentSettings settings, bool isPoC, bool isPoC2, out Pen pen, out Brush brush)
    {
        pen = settings.CustomPen;
        var customColor = Color.Empty;
        if (settings.ColoringMode != VolumeProfileColoringMode.None)
        {
            customColor = this.GetCustomColor(value, field, settings);
        }

        if (settings.VisualizationFillType == VolumeProfileVisualizationFillType.Intensity && !customColor.IsEmpty)
        {
            customColor = ChartUtils.GetLighterColor(minValue, maxValue, Math.Abs(value), customColor, 51);
        }

        GetColors(isValueAreaCell, customColor, Color.Empty, settings, isPoC, isPoC2, pen, out brush);
    }

    
    /// <summary>
    /// Sets the text brush and recolours the given pen. Outside Custom colouring the default font
    /// brush is used unless a text colour is given; Custom colouring always uses CustomBrush set to
    /// the text colour. Rows outside the value area fade in Shadow mode or take the custom
    /// out-of-area colours, and highlighted POCs then take their text brushes. CustomBrush and the
    /// pen belong to the settings and are changed in place.
    /// </summary>
    private void GetColors(bool isValueAreaCell, Color color, Color textColor, VolumeProfileContentSettings settings,
        bool isPoC, bool isPoC2, Pen pen,
        out Brush brush)
    {
        if (settings.ColoringMode != VolumeProfileColoringMode.Custom)
        {
            brush = settings.FontBrush;
            if (!textColor.IsEmpty)
            {
                settings.CustomBrush.Color = textColor;
                brush = settings.CustomBrush;
            }
        }
        else
        {
            settings.CustomBrush.Color = textColor;
            brush = settings.CustomBrush;
        }

        pen.Width = 1.0f;
        pen.Color = color;
        if (settings.ShowValueArea)
        {
            if (settings.ValueAreaView == VolumeProfileValueAreaView.FullView
                || settings.ValueAreaView == VolumeProfileValueAreaView.AreaOnly)
            {
                if (!isValueAreaCell)
                {
                    if (settings.OutOfValueAreaColoringMode == VolumeProfileOutOfValueAreaColoringMode.Shadow
                        && !color.IsEmpty)
                    {
                        // Keeps the colour and scales its alpha to 30 percent, so 255 becomes 76.
                        pen.Color = Color.FromArgb((int)(color.A * 0.3), pen.Color);
                    }
                    else if (settings.OutOfValueAreaColoringMode == VolumeProfileOutOfValueAreaColoringMode.CustomColor)
                    {
                        pen.Color = settings.OutOfValueAreaCustomBackColor.Color;
                        brush = settings.OutOfValueAreaCustomTextColor.Brush;
                    }
                }
            }
        }

        if (isPoC && settings.HighlightPOCValue)
        {
            if (settings.UseHighlightPOCValueTextColor)
            {
                brush = settings.POCTextPen.Brush;
            }

            if (settings.UseHighlightPOCValueBackColor)
            {
                pen = settings.MaxBackPen;
            }
        }

        if (isPoC2 && settings.HighlightPOCValue2)
        {
            if (settings.UseHighlightPOCValueTextColor2)
            {
                brush = settings.POCTextPen2.Brush;
            }

            if (settings.UseHighlightPOCValueBackColor2)
            {
                pen = settings.POCBackPen2;
            }
        }
    }

    
    /// <summary>
    /// Picks the base colour for a field's data type: trades and volume, or no type, use their
    /// colours, delta uses the negative or positive colour by sign and Color.Empty at zero, and any
    /// other type gives Color.Empty, which GetColors leaves unfaded.
    /// </summary>
    private Color GetCustomColor(double value, VolumeAnalysisField field, VolumeProfileContentSettings volumeProfileSettings)
    {
        var num1 = VolumeProfileUtils.GetDataType(field);
        var empty = Color.Empty;
        if (num1 == VolumeAnalysisDataType.Trades)
        {
            empty = volumeProfileSettings.TradeColor;
        }
        else if (num1 == VolumeAnalysisDataType.Volume || num1 == VolumeAnalysisDataType.None)
        {
            empty = volumeProfileSettings.VolumeColor;
        }
        else if (num1 == VolumeAnalysisDataType.Delta)
        {
            if (value < 0)
            {
                empty = volumeProfileSettings.DeltaNegativeColor;
            }
            else if (value == 0)
            {
                empty = Color.Empty;
            }
            else
            {
                empty = volumeProfileSettings.DeltaPositiveColor;
            }
        }

        return empty;
    }

    
    /// <summary>
    /// Same colour with its alpha multiplied and truncated; 0.3 on alpha 200 gives 60.
    /// </summary>
    private Color GetColorWithOpacity(Color color, double multiplier)
    {
        return Color.FromArgb((int)(color.A * multiplier), color);
    }

    
    /// <summary>
    /// Pen for the column's side line: ByDataType picks by the field's data type, splitting delta
    /// by the sign of value with zero counted as positive; the By modes use their own pens, Custom
    /// the custom pen, and anything else the volume pen.
    /// </summary>
    private Pen GetPen(VolumeProfileContentSettings settings, double value)
    {
        switch (settings.ColoringMode)
        {
            case VolumeProfileColoringMode.ByDataType:
                var num1 = VolumeProfileUtils.GetDataType(settings.Field);
                if (num1 == VolumeAnalysisDataType.Trades)
                {
                    return settings.TradePen;
                }

                if (num1 == VolumeAnalysisDataType.Delta)
                {
                    return value >= 0 ? settings.DeltaPositivePen : settings.DeltaNegativPen;
                }

                return settings.VolumePen;
            case VolumeProfileColoringMode.ByVolume:
                return settings.VolumePen;
            case VolumeProfileColoringMode.ByTrades:
                return settings.TradePen;
            case VolumeProfileColoringMode.ByDelta:
                return settings.DeltaDefaultPen;
            case VolumeProfileColoringMode.Custom:
                return settings.CustomPen;
            default:
                return settings.VolumePen;
        }
    }

    
    /// <summary>
    /// Immutable bundle of layout values for one Render pass: the area and column rectangle,
    /// converters, row offset, padded range, footer offsets and cell widths.
    /// </summary>
    private sealed class DrawData
    {
        
        private readonly Rectangle area;

        
        private readonly RectangleF rectangle;

        
        private readonly IPointsConverter pointsConverter;

        
        private readonly int xScale;

        
        /// <summary>
        /// Offset from a row's price y to the top of its cell, not the full row height.
        /// </summary>
        private readonly int yStep;

        
        private readonly ChartSeriesDataConverter priceConverter;

        
        private readonly IFormattedValueProvider formattedValueProvider;

        
        /// <summary>
        /// True when rows are merged because one price step spans fewer than VP_MIN_REQUIRED_Y_STEP
        /// pixels.
        /// </summary>
        private readonly bool aggregationMode;

        
        private readonly int rightRangeX;

        
        private readonly int leftRangeX;

        
        private readonly int windowBottom;

        
        /// <summary>
        /// Footer offsets shared by every pass of a footprint through the same array; only passes
        /// with a footer row above 0 add them up.
        /// </summary>
        private readonly int[] footerDifferentiation;

        
        /// <summary>
        /// Spacing of extra vertical grid lines inside the column; 0 or less draws none.
        /// </summary>
        private readonly int additionalCellWidth;

        
        /// <summary>
        /// Set only on the background pass; it makes levels split around the central area.
        /// </summary>
        private readonly float? centralAreaWidth;

        
        public Rectangle Area
        {
            get
            {
                return this.area;
            }

            init
            {
                this.area = value;
            }
        }

        
        public RectangleF Rectangle
        {
            get
            {
                return this.rectangle;
            }

            init
            {
                this.rectangle = value;
            }
        }

        
        public IPointsConverter PointsConverter
        {
            get
            {
                return this.pointsConverter;
            }

            init
            {
                this.pointsConverter = value;
            }
        }

        
        public int XScale
        {
            get
            {
                return this.xScale;
            }

            init
            {
                this.xScale = value;
            }
        }

        
        public int YStep
        {
            get
            {
                return this.yStep;
            }

            init
            {
                this.yStep = value;
            }
        }

        
        public ChartSeriesDataConverter PriceConverter
        {
            get
            {
                return this.priceConverter;
            }

            init
            {
                this.priceConverter = value;
            }
        }

        
        public IFormattedValueProvider FormattedValueProvider
        {
            get
            {
                return this.formattedValueProvider;
            }

            init
            {
                this.formattedValueProvider = value;
            }
        }

        
        public bool AggregationMode
        {
            get
            {
                return this.aggregationMode;
            }

            init
            {
                this.aggregationMode = value;
            }
        }

        
        public int RightRangeX
        {
            get
            {
                return this.rightRangeX;
            }

            init
            {
                this.rightRangeX = value;
            }
        }

        
        public int LeftRangeX
        {
            get
            {
                return this.leftRangeX;
            }

            init
            {
                this.leftRangeX = value;
            }
        }

        
        public int WindowBottom
        {
            get
            {
                return this.windowBottom;
            }

            init
            {
                this.windowBottom = value;
            }
        }

        
        public int[] FooterDifferentiation
        {
            get
            {
                return this.footerDifferentiation;
            }

            init
            {
                this.footerDifferentiation = value;
            }
        }

        
        public int AdditionalCellWidth
        {
            get
            {
                return this.additionalCellWidth;
            }

            init
            {
                this.additionalCellWidth = value;
            }
        }

        
        public float? CentralAreaWidth
        {
            get
            {
                return this.centralAreaWidth;
            }

            init
            {
                this.centralAreaWidth = value;
            }
        }
    }

    
    /// <summary>
    /// Immutable bundle of the filtered rows and settings for one pass, with the aggregated step,
    /// the symbol's tick, the profile time used for style lookups, and the value range used for bar
    /// widths and colour intensity.
    /// </summary>
    private sealed class RenderData
    {
        
        private readonly FilteredResult filteredResult;

        
        private readonly VolumeProfileContentSettings settings;

        
        private readonly Symbol symbol;

        
        /// <summary>
        /// Aggregated price step, used to step the horizontal grid lines.
        /// </summary>
        private readonly double tickSize;

        
        /// <summary>
        /// Unaggregated symbol tick, used for the POC distance check.
        /// </summary>
        private readonly double symbolTickSize;

        
        /// <summary>
        /// Profile time; without it custom styles and imbalance zones are not looked up.
        /// </summary>
        private readonly long? time;

        
        /// <summary>
        /// Bars are scaled so this value fills the column width; it is the custom maximum when one
        /// is set.
        /// </summary>
        private readonly double maxItem;

        
        private readonly double minItem;

        
        public FilteredResult FilteredResult
        {
            get
            {
                return this.filteredResult;
            }

            init
            {
                this.filteredResult = value;
            }
        }

        
        public VolumeProfileContentSettings Settings
        {
            get
            {
                return this.settings;
            }

            init
            {
                this.settings = value;
            }
        }

        
        public Symbol Symbol
        {
            get
            {
                return this.symbol;
            }

            init
            {
                this.symbol = value;
            }
        }

        
        public double TickSize
        {
            get
            {
                return this.tickSize;
            }

            init
            {
                this.tickSize = value;
            }
        }

        
        public double SymbolTickSize
        {
            get
            {
                return this.symbolTickSize;
            }

            init
            {
                this.symbolTickSize = value;
            }
        }

        
        public long? Time
        {
            get
            {
                return this.time;
            }

            init
            {
                this.time = value;
            }
        }

        
        public double MaxItem
        {
            get
            {
                return this.maxItem;
            }

            init
            {
                this.maxItem = value;
            }
        }

        
        public double MinItem
        {
            get
            {
                return this.minItem;
            }

            init
            {
                this.minItem = value;
            }
        }
    }

    
    /// <summary>
    /// Immutable bundle of per-pass switches and shared collections: the layer the pass draws,
    /// whether it draws text, grid and visualization, the POC prices it defers and the list
    /// deferred levels go to.
    /// </summary>
    private sealed class OtherData
    {
        
        private readonly ProfileIntersectionInfo profileIntersectionInfo;

        
        private readonly VolumeAnalysisStyle getCustomStyle;

        
        private readonly VolumeAnalysisPriceStyle getSpecificStyle;

        
        private readonly ImbalanceZoneColorInfo imbalanceZoneColorInfo;

        
        /// <summary>
        /// Null turns deferring off, so every row is drawn at once.
        /// </summary>
        private readonly List<double> pocPrices;

        
        private readonly Level layer;

        
        /// <summary>
        /// Footer row 0 puts the total right under the data; a higher index adds the footer
        /// offsets.
        /// </summary>
        private readonly int footerRowIndex;

        
        /// <summary>
        /// Shared by all passes of one footprint and read by RenderMix.
        /// </summary>
        private readonly List<VolumeProfileLevel> levelsForMixing;

        
        private readonly bool withText;

        
        private readonly bool withGrid;

        
        private readonly bool withVisualisation;

        
        /// <summary>
        /// When set, cell fills, borders, grid, side line, total and value-area lines are not
        /// drawn; intersection info is still recorded.
        /// </summary>
        private readonly bool extendingLinesOnly;

        
        public ProfileIntersectionInfo ProfileIntersectionInfo
        {
            get
            {
                return this.profileIntersectionInfo;
            }

            init
            {
                this.profileIntersectionInfo = value;
            }
        }

        
        public VolumeAnalysisStyle GetCustomStyle
        {
            get
            {
                return this.getCustomStyle;
            }

            init
            {
                this.getCustomStyle = value;
            }
        }

        
        public VolumeAnalysisPriceStyle GetSpecificStyle
        {
            get
            {
                return this.getSpecificStyle;
            }

            init
            {
                this.getSpecificStyle = value;
            }
        }

        
        public ImbalanceZoneColorInfo ImbalanceZoneColorInfo
        {
            get
            {
                return this.imbalanceZoneColorInfo;
            }

            init
            {
                this.imbalanceZoneColorInfo = value;
            }
        }

        
        public List<double> POCPrices
        {
            get
            {
                return this.pocPrices;
            }

            init
            {
                this.pocPrices = value;
            }
        }

        
        public Level Layer
        {
            get
            {
                return this.layer;
            }

            init
            {
                this.layer = value;
            }
        }

        
        public int FooterRowIndex
        {
            get
            {
                return this.footerRowIndex;
            }

            init
            {
                this.footerRowIndex = value;
            }
        }

        
        public List<VolumeProfileLevel> LevelsForMixing
        {
            get
            {
                return this.levelsForMixing;
            }

            init
            {
                this.levelsForMixing = value;
            }
        }

        
        public bool WithText
        {
            get
            {
                return this.withText;
            }

            init
            {
                this.withText = value;
            }
        }

        
        public bool WithGrid
        {
            get
            {
                return this.withGrid;
            }

            init
            {
                this.withGrid = value;
            }
        }

        
        public bool WithVisualisation
        {
            get
            {
                return this.withVisualisation;
            }

            init
            {
                this.withVisualisation = value;
            }
        }

        
        public bool ExtendingLinesOnly
        {
            get
            {
                return this.extendingLinesOnly;
            }

            init
            {
                this.extendingLinesOnly = value;
            }
        }
    }

    
    /// <summary>
    /// One drawn row: its cell rectangle, the rectangle of its column or footprint, pens, text and
    /// POC flags. Render with a pen draws the fill, RenderBorder the border and Render with a font
    /// the text, which lets RenderMix combine parts of different levels. With CentralAreaWidth set,
    /// fill and border are split around a gap centred in Area.
    /// </summary>
    private class VolumeProfileLevel
    {
        
        private double price;

        
        private RectangleF rectangle;

        
        private RectangleF area;

        
        private Pen pen;

        
        private Pen borderPen;

        
        /// <summary>
        /// Backs IsVisulisationNone.
        /// </summary>
        private bool isVisualisationHide;

        
        private bool isPocBackground;

        
        private bool isPocTextFont;

        
        private bool isPocTextColor;

        
        private bool isPocBorder;

        
        private Rectangle textRectangle;

        
        private RectangleF labelRectangle;

        
        private string formattedValue;

        
        private bool withText;

        
        private bool showValue;

        
        private bool showLabel;

        
        private Brush textBrush;

        
        private Font font;

        
        private StringFormat stringFormat;

        
        private LabelPosition labelPosition;

        
        private HistogramPosition position;

        
        /// <summary>
        /// Fixed at creation; RenderMix sorts levels into background and columns by it.
        /// </summary>
        private readonly Level layer;

        
        /// <summary>
        /// Inset applied to the borders of a split level, the grid pen width when the grid is on.
        /// </summary>
        private float additionalWidth;

        
        /// <summary>
        /// Width of the gap centred in Area; null draws the cell in one piece.
        /// </summary>
        private float? centralAreaWidth;

        
        public double Price
        {
            get
            {
                return this.price;
            }

            set
            {
                this.price = value;
            }
        }

        
        public RectangleF Rectangle
        {
            get
            {
                return this.rectangle;
            }

            set
            {
                this.rectangle = value;
            }
        }

        
        public RectangleF Area
        {
            get
            {
                return this.area;
            }

            set
            {
                this.area = value;
            }
        }

        
        public Pen Pen
        {
            get
            {
                return this.pen;
            }

            set
            {
                this.pen = value;
            }
        }

        
        public Pen BorderPen
        {
            get
            {
                return this.borderPen;
            }

            set
            {
                this.borderPen = value;
            }
        }

        
        public bool IsVisulisationNone
        {
            get
            {
                return this.isVisualisationHide;
            }

            set
            {
                this.isVisualisationHide = value;
            }
        }

        
        public bool IsPOCBackground
        {
            get
            {
                return this.isPocBackground;
            }

            set
            {
                this.isPocBackground = value;
            }
        }

        
        public bool IsPOCTextFont
        {
            get
            {
                return this.isPocTextFont;
            }

            set
            {
                this.isPocTextFont = value;
            }
        }

        
        public bool IsPOCTextColor
        {
            get
            {
                return this.isPocTextColor;
            }

            set
            {
                this.isPocTextColor = value;
            }
        }

        
        public bool IsPOCBorder
        {
            get
            {
                return this.isPocBorder;
            }

            set
            {
                this.isPocBorder = value;
            }
        }

        
        public Rectangle TextRectangle
        {
            get
            {
                return this.textRectangle;
            }

            set
            {
                this.textRectangle = value;
            }
        }

        
        public RectangleF LabelRectangle
        {
            get
            {
                return this.labelRectangle;
            }

            set
            {
                this.labelRectangle = value;
            }
        }

        
        public string FormattedValue
        {
            get
            {
                return this.formattedValue;
            }

            set
            {
                this.formattedValue = value;
            }
        }

        
        public bool WithText
        {
            get
            {
                return this.withText;
            }

            set
            {
                this.withText = value;
            }
        }

        
        public bool ShowValue
        {
            get
            {
                return this.showValue;
            }

            set
            {
                this.showValue = value;
            }
        }

        
        public bool ShowLabel
        {
            get
            {
                return this.showLabel;
            }

            set
            {
                this.showLabel = value;
            }
        }

        
        public Brush TextBrush
        {
            get
            {
                return this.textBrush;
            }

            set
            {
                this.textBrush = value;
            }
        }

        
        public Font Font
        {
            get
            {
                return this.font;
            }

            set
            {
                this.font = value;
            }
        }

        
        public StringFormat StringFormat
        {
            get
            {
                return this.stringFormat;
            }

            set
            {
                this.stringFormat = value;
            }
        }

        
        public LabelPosition LabelPosition
        {
            get
            {
                return this.labelPosition;
            }

            set
            {
                this.labelPosition = value;
            }
        }

        
        public HistogramPosition Position
        {
            get
            {
                return this.position;
            }

            set
            {
                this.position = value;
            }
        }

        
        public Level Layer
        {
            get
            {
                return this.layer;
            }

            init
            {
                this.layer = value;
            }
        }

        
        public float AdditionalWidth
        {
            get
            {
                return this.additionalWidth;
            }

            set
            {
                this.additionalWidth = value;
            }
        }

        
        public float? CentralAreaWidth
        {
            get
            {
                return this.centralAreaWidth;
            }

            set
            {
                this.centralAreaWidth = value;
            }
        }

        
        /// <summary>
        /// Fills the cell with the override pen's brush, or its own pen's, and does nothing when
        /// both are null; a 1-pixel cell is drawn as a line. With a central area, a cell reaching
        /// past the gap's left edge is cut there and resumed after the gap: in an area from 0 to
        /// 300 with a 40-pixel gap the cut is at 129, so a cell from 10 to 200 becomes 10 to 129
        /// and 170 to 199.
        /// </summary>
        public virtual void Render(Graphics graphics, Pen overridePen = null)
        {
            
            var pen = overridePen ?? this.Pen;
            if (pen == null)
            {
                return;
            }

            if (this.Rectangle.Height == 1)
            {
                if (!this.CentralAreaWidth.HasValue)
                {
                    graphics.DrawLine(pen, this.Rectangle.X, this.Rectangle.Y, this.Rectangle.Right, this.Rectangle.Y);

                    return;
                }

                var rect = this.Rectangle;
                var maxSize = this.Area.Right - (this.Area.Width / 2) - ((float)this.CentralAreaWidth / 2) - 1;
                if (rect.Right > maxSize)
                {
                    rect.Width = maxSize - rect.X;
                    var secondRect = this.Rectangle;

                    // Aproximation
                    secondRect.X = rect.Right + (float)this.CentralAreaWidth + 1;
                    secondRect.Width -= rect.Width + (float)this.CentralAreaWidth + 2;

                    graphics.DrawLine(pen, rect.X, rect.Y, rect.Right, rect.Y);
                    graphics.DrawLine(pen, secondRect.X, secondRect.Y, secondRect.Right, secondRect.Y);
                }
                else
                {
                    graphics.DrawLine(pen, rect.X, rect.Y, rect.Right, rect.Y);
                }

                return;
            }

            if (!this.CentralAreaWidth.HasValue)
            {
                graphics.FillRectangle(pen.Brush, this.Rectangle);

                return;
            }

            var rectangleF = this.Rectangle;

            // Aproximation
            var maximum = this.Area.Right - (this.Area.Width / 2) - ((float)this.CentralAreaWidth / 2) - 1;
            if (rectangleF.Right > maximum)
            {
                rectangleF.Width = maximum - rectangleF.X;
                var secondRect = this.Rectangle;

                secondRect.X = rectangleF.Right + (float)this.CentralAreaWidth + 1;
                secondRect.Width -= rectangleF.Width + (float)this.CentralAreaWidth + 2;

                graphics.FillRectangle(pen.Brush, rectangleF);
                graphics.FillRectangle(pen.Brush, secondRect);
            }
            else
            {
                graphics.FillRectangle(pen.Brush, rectangleF);
            }
        }

        
        /// <summary>
        /// Draws the border inside the cell with BorderPen; 1-pixel cells and levels without a
        /// border pen get none. Split cells get two borders, each inset by AdditionalWidth.
        /// </summary>
        public void RenderBorder(Graphics graphics)
        {
            if (this.Rectangle.Height == 1 || this.BorderPen == null)
            {
                return;
            }

            if (!this.CentralAreaWidth.HasValue)
            {
                VolumeProfileLevel.DrawRectangle(graphics, this.Rectangle, this.BorderPen);

                return;
            }

            var rect = this.Rectangle;

            // Aproximation
            var maximum = this.Area.Right - (this.Area.Width / 2) - ((float)this.CentralAreaWidth / 2) - 1;
            if (rect.Right > maximum)
            {
                rect.Width = maximum - rect.X;
                var secondRect = this.Rectangle;

                // Aproximation
                secondRect.X = rect.Right + (float)this.CentralAreaWidth + 1;
                secondRect.Width -= rect.Width + (float)this.CentralAreaWidth + 2;

                VolumeProfileLevel.DrawRectangle(graphics, rect, this.BorderPen, this.AdditionalWidth);
                VolumeProfileLevel.DrawRectangle(graphics, secondRect, this.BorderPen, this.AdditionalWidth);
            }
            else
            {
                VolumeProfileLevel.DrawRectangle(graphics, rect, this.BorderPen);
            }
        }

        
        /// <summary>
        /// Draws the level's text, preferring the override font and brush. Nothing is drawn unless
        /// text is enabled, Area is at least 20 pixels wide, the text box at least 5 high and a
        /// font and brush exist; values go in the text box, otherwise the value goes in the label
        /// box when a label position is set.
        /// </summary>
        public void Render(Graphics graphics, Font overrideFont = null, Brush overrideBrush = null)
        {
            if (!this.WithText)
            {
                return;
            }

            var font = overrideFont ?? this.Font;
            var textBrush = overrideBrush ?? this.TextBrush;

            
            var drawRectangle = this.LabelRectangle;
            
            if (this.Area.Width >= 20
                && this.TextRectangle.Height >= 5
                && textBrush != null
                && font != null)
            {
                
                if (this.ShowValue)
                    graphics.DrawString(this.FormattedValue, font, textBrush, this.TextRectangle, this.StringFormat);
                else if (ShowLabel && this.LabelPosition != LabelPosition.None)
                    graphics.DrawString(this.FormattedValue, font, textBrush, drawRectangle, this.StringFormat);
            }
        }

        
        /// <summary>
        /// Draws an outline kept inside the given bounds: it shrinks by offset, then by the pen
        /// width centred, so a 50 by 10 rectangle at 0,0 with a 2-pixel pen is drawn at 1,1 with
        /// size 48 by 8. Outlines left 1 pixel or less in either size, or without a pen, are
        /// skipped.
        /// </summary>
        internal static void DrawRectangle(Graphics graphics, RectangleF rectangle, Pen pen, float offset = 0)
        {
            rectangle.Height -= offset;
            rectangle.Width -= offset;

            rectangle.X += offset / 2;
            rectangle.Y += offset / 2;

            if (pen != null)
            {
                rectangle.Width -= pen.Width;
                rectangle.X += pen.Width / 2;

                rectangle.Height -= pen.Width;
                rectangle.Y += pen.Width / 2;

                if (rectangle.Height > 1 && rectangle.Width > 1)
                    graphics.DrawRectangle(pen, rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height);
            }
        }
    }

    
    /// <summary>
    /// Ratio row drawn as two parts, buy and sell, each in its own colour.
    /// </summary>
    private sealed class RatioProfileLevel : VolumeProfileLevel
    {
        
        private RectangleF rightPartRect;

        
        private RectangleF leftPartRect;

        
        private Color buyColor;

        
        private Color sellColor;

        
        public RectangleF LeftPart
        {
            get
            {
                return this.leftPartRect;
            }

            set
            {
                this.leftPartRect = value;
            }
        }

        
        public RectangleF RightPart
        {
            get
            {
                return this.rightPartRect;
            }

            set
            {
                this.rightPartRect = value;
            }
        }

        
        public Color BuyColor
        {
            get
            {
                return this.buyColor;
            }

            set
            {
                this.buyColor = value;
            }
        }

        
        public Color SellColor
        {
            get
            {
                return this.sellColor;
            }

            set
            {
                this.sellColor = value;
            }
        }

        
        /// <summary>
        /// Fills the buy and sell parts in their colours, as lines for 1-pixel cells. An override
        /// pen contributes only its brush through a new pen; without one the level's own pen,
        /// cloned by FillLevel, is recoloured.
        /// </summary>
        public override void Render(Graphics graphics, Pen pen = null)
        {
            var pen1 = this.Pen;
            if (pen != null)
                pen1 = new Pen(pen.Brush);

            if (pen1 != null)
            {
                if (Rectangle.Height == 1)
                {
                    pen1.Color = this.BuyColor;
                    graphics.DrawLine(pen1, LeftPart.X, LeftPart.Y, LeftPart.Right, LeftPart.Y);
                    pen1.Color = this.SellColor;
                    graphics.DrawLine(pen1, RightPart.X, RightPart.Y, RightPart.Right, RightPart.Y);
                }
                else
                {
                    pen1.Color = this.BuyColor;
                    graphics.FillRectangle(pen1.Brush, LeftPart);
                    pen1.Color = this.SellColor;
                    graphics.FillRectangle(pen1.Brush, RightPart);
                }
            }
        }
    }

    
    /// <summary>
    /// Marks whether a level comes from the background pass of the general settings or from a
    /// content column.
    /// </summary>
    private enum Level
    {
        
        Background,

        
        Foreground
    }
}
