/*
 * Draws VWAP series on a chart window with GDI+: the VWAP line, standard-deviation bands and
 * permissible-deviation bands for the visible time span, plus horizontal forward-extension lines
 * and areas carried over from earlier ranges. Draw walks screen columns from the first visible
 * history item, maps each column back to a history index and collects points per range. It flushes
 * and strokes those points whenever the range index changes or the item passes the right edge.
 * Forward extensions come from a cache that SetVwapAreasForwardExtensions must fill beforehand,
 * filtered by FilterLines. While drawing, Draw records the min and max values it painted and
 * returns whether the mouse is over a VWAP vertex.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder.Models;

namespace TradingPlatform.PresentationLayer.Plugins.VWAPRenderer.Renderer
{
    /// <summary>
    /// Holds the renderer settings and a cache of forward-extension areas between calls, and
    /// exposes the value range painted by the last Draw call.
    /// </summary>
    internal sealed class VwapDataRenderer : IDisposable
    {
        /// <summary>
        /// Lowest value painted at a non-negative X during the last Draw; it stays at
        /// double.MaxValue when nothing was painted, so callers see an inverted range.
        /// </summary>
        public double MinRendererValue { get; private set; }

        /// <summary>
        /// Highest painted value, the counterpart of MinRendererValue; it stays at double.MinValue
        /// when nothing was painted.
        /// </summary>
        public double MaxRendererValue { get; private set; }

        public VwapRendererSettings Settings { get; }

        /// <summary>
        /// Forward-extension areas rebuilt by SetVwapAreasForwardExtensions, already filtered by
        /// FilterLines, and read by Draw on each pass.
        /// </summary>
        private readonly List<VwapGradientForwardExtension> vwapAreasGradientForwardExtensions;

        /// <summary>
        /// False while the cache is being rebuilt and until the first build, so Draw skips forward
        /// extensions rather than reading a partly filled list.
        /// </summary>
        private bool isVwapAreasForwardExtensionsValid;

        public VwapDataRenderer(VwapRendererSettings settings)
        {
            this.Settings = settings;
            // Starts inverted so the first Math.Min and Math.Max in Draw take the first real
            // value.
            this.MinRendererValue = double.MaxValue;
            this.MaxRendererValue = double.MinValue;
            vwapAreasGradientForwardExtensions = new List<VwapGradientForwardExtension>();
        }

        /// <summary>
        /// Returns true only when the mouse lies near a VWAP vertex; it returns false early,
        /// drawing nothing, on empty history or when the first item is not an IVwapHistoryItem.
        /// </summary>
        internal bool Draw(Graphics graph, ChartWindow window, DateTime fromTime, DateTime toTime, PluginRenderer pluginRenderer, 
            ChartSeriesDataConverter yConverter, float xScale, Point mousePosition = default(Point), ISessionsContainer sessionsContainer = null )
        {
            // The range is reset on every call, so it reflects only this frame and not earlier
            // ones.
            MinRendererValue = double.MaxValue;
            MaxRendererValue = double.MinValue;
            var data = pluginRenderer.HistoricalData;

            if (data == null || data.Count == 0)
                return false;

            // The binary search expects TicksLeft to grow with index under
            // SeekOriginHistory.Begin.
            var fromIndex = GetIndexByTime(fromTime, data, SeekOriginHistory.Begin);
            if (fromIndex < 0)
                return false;

            // Index 1 is not stepped back, so stepping back only happens from index 2 upward.
            if (fromIndex > 1)
            {
                fromIndex--; //to find the connection point with line on left out of window
            }

            bool foundMousePosition = false;
            var lastVwap = data[fromIndex, SeekOriginHistory.Begin] as IVwapHistoryItem;
            if (lastVwap == null)
            {
                return false;
            }
            var lastRangeIndex = lastVwap.RangeIndex; 
            // Right end for forward extensions: the screen X of toTime plus one bar width, pulled
            // back half a bar unless it lands exactly on the client rectangle's right edge.
            float drawByXpos = (float)window.CoordinatesConverter.GetChartX(toTime) + xScale; 

            var inRangeDate = (sessionsContainer != null) ? sessionsContainer.ContainsDate(toTime) : true;
            if (drawByXpos != window.ClientRectangle.Right)
            {
                drawByXpos = drawByXpos - xScale / 2;
            }
            // The previous smoothing mode is saved here and restored before returning, so
            // anti-aliasing does not leak to later drawing on the same Graphics.
            var smoothingMode = graph.SmoothingMode;
            graph.SmoothingMode = SmoothingMode.AntiAlias;
            graph.SetClip(window.ClientRectangle);
            // These point lists collect one range at a time and are cleared after each flush;
            // there is one top list and one bottom list per enabled deviation, indexed like
            // Settings.EnabledDeviations.
            var secondDeviationsPoints = new List<IList<Point>>();
            var firstDeviationsPoints = new List<IList<Point>>();
            var vwapPoints = new List<Point>();
            var downVwapPoints = new List<IList<Point>>();
            var uptVwapPoints = new List<IList<Point>>();
            var mpdDeviationsPointsTop = new List<Point>();
            var mpdDeviationsPointsBottom = new List<Point>();
            var halfXScale = xScale / 2d;
            for (int i = 0; i < this.Settings.EnabledDeviations.Count; i++)
            {
                secondDeviationsPoints.Add(new List<Point>());
                firstDeviationsPoints.Add(new List<Point>());
            }
            // In Colors mode the VWAP line is split into up and down runs; each direction starts
            // with one empty run so the counters below can index it at once.
            if (Settings.VwapLineDrawingMode == VwapVisualModes.Colors)
            {
                downVwapPoints.Add(new List<Point>());
                uptVwapPoints.Add(new List<Point>());
            }
            // Builds the list of history indices to visit by stepping across the screen one bar
            // width at a time from the first item's X. Each column is turned back into a time, and
            // the walk stops at the first column past toTime.
            var originalX = (int)window.PointsConverter.GetScreenX(lastVwap.TicksLeft);
            var temp = new List<int>();
            for (var x = originalX; x < window.ClientRectangle.Right; x += (int)window.XScale)
            {
                var time = (long)window.PointsConverter.GetDataX(x);
                if (time > toTime.Ticks) break;
                temp.Add(GetIndexByTime(new DateTime(time, DateTimeKind.Utc), data, SeekOriginHistory.Begin));
            }

            // Seeded with the first item's direction so the first point never counts as a
            // direction change.
            VwapDirection? lastDirection = lastVwap.Direction;
            int downCounter = 0;
            int uptCounter = 0;
            for (int i = 0; i < temp.Count; i++)
            {
                var newIndex = temp[i];
                IVwapHistoryItem currentVwap = null;
                // currentVwap is the item after the one this column maps to; it is null on the
                // last column or past the end of the data, which forces a flush and ends the loop.
                if (i < temp.Count - 1)
                {
                    currentVwap = data.Count > newIndex + 1 ? data[newIndex + 1, SeekOriginHistory.Begin] as IVwapHistoryItem : null;
                }

                // An item starting after toTime is still drawn so the line reaches the right edge,
                // and then the loop ends.
                var isRightSide = lastVwap.TicksLeft > toTime.Ticks;

                // Vertices sit at the horizontal centre of the bar, with Y taken from the item's
                // value through the optional series converter.
                var drawingPoint = new Point((int)Math.Round(window.PointsConverter.GetScreenX(lastVwap.TicksLeft) + halfXScale), (int)Math.Round(GetScreenValue(lastVwap.Value, yConverter, window.CoordinatesConverter)));
                if (Settings.VwapLineDrawingMode != VwapVisualModes.Colors)
                {
                    vwapPoints.Add(drawingPoint); 
                }
                else
                {
                    // On a direction change the point goes into both the new run and the run of
                    // the other colour. Example: directions Up, Up, Down put the first two points
                    // in up run 0; the third opens down run 1 and is also added to up run 0, so
                    // the two colours join without a gap.
                    if (lastDirection != lastVwap.Direction)
                    {
                        if (lastVwap.Direction == VwapDirection.Down)
                        {
                            downVwapPoints.Add(new List<Point>());
                            downCounter++;
                            downVwapPoints[downCounter].Add(drawingPoint);
                            uptVwapPoints[uptCounter].Add(drawingPoint);
                        }
                        else
                        {
                            uptVwapPoints.Add(new List<Point>());
                            uptCounter++;
                            uptVwapPoints[uptCounter].Add(drawingPoint);
                            downVwapPoints[downCounter].Add(drawingPoint);
                        }
                    }
                    else
                    {
                        if (lastVwap.Direction == VwapDirection.Down)
                        {
                            downVwapPoints[downCounter].Add(drawingPoint);
                        }
                        else
                        {
                            uptVwapPoints[uptCounter].Add(drawingPoint);
                        }
                    }

                    lastDirection = lastVwap.Direction;
                }
                // Hit test: the mouse counts as over the line when it is within half a bar
                // horizontally and within the VWAP pen width plus 3 pixels vertically of any
                // vertex. A mouse at (0,0), the default, is treated as no mouse at all.
                if (!foundMousePosition)
                {
                    if (mousePosition != default(Point))
                    {
                        var diffX = mousePosition.X - drawingPoint.X;
                        var diffY = mousePosition.Y - drawingPoint.Y;
                        var halfOfPixelsRange = (float)halfXScale;
                        var pixelsRange = Settings.LineVwapPen.Width + 3;
                        foundMousePosition = (diffX <= halfOfPixelsRange && diffX >= -halfOfPixelsRange) && (diffY >= -pixelsRange && diffY <= pixelsRange);
                    }
                }

                // Bands are drawn only for items whose STD coefficient is neither NaN nor the
                // default, so such items add no band points.
                var isAnyDeviationEnabled = Settings.ShowStandardDeviation && !lastVwap.STDCoefficient.IsNanOrDefault();
                if (isAnyDeviationEnabled)
                {
                    for (var d = 0; d < Settings.EnabledDeviations.Count; ++d)
                    {
                        var deviation = Settings.EnabledDeviations[d].Calculate(lastVwap);
                        var topDeviation = lastVwap.Value + deviation;
                        var bottomDeviation = lastVwap.Value - deviation;
                        // Only the top value is converted; the bottom point mirrors the top's
                        // pixel distance below the VWAP point, so the bands are symmetric on
                        // screen even when the converter is not linear.
                        var deviationPoints = GetYPointByDimension(yConverter, window.CoordinatesConverter, ref topDeviation, ref drawingPoint);
                        var topPoint = deviationPoints.Item1;
                        var bottomPoint = deviationPoints.Item2;
                        firstDeviationsPoints[d].Add(topPoint);
                        secondDeviationsPoints[d].Add(bottomPoint);
                        // Only the last enabled deviation and points at non-negative X feed the
                        // value range; bands closer to the VWAP line do not.
                        if (drawingPoint.X >= 0 && (d == Settings.EnabledDeviations.Count - 1))
                        {
                            MinRendererValue = Math.Min(MinRendererValue, bottomDeviation);
                            MaxRendererValue = Math.Max(MaxRendererValue, topDeviation);
                        }
                    }
                }
                var isMdpEnabled = Settings.ShowPermissibleDeviation && !lastVwap.MPDCoefficient.IsNanOrDefault();
                if (isMdpEnabled)
                {
                    // The permissible-deviation band is the VWAP value plus or minus
                    // MPDDeviationsValue times the item's MPD coefficient. Example: value 100,
                    // setting 2, coefficient 1.5 gives 103 and 97.
                    var topDeviation = lastVwap.Value + Settings.MPDDeviationsValue * lastVwap.MPDCoefficient;
                    var bottomDeviation = lastVwap.Value - Settings.MPDDeviationsValue * lastVwap.MPDCoefficient;
                    var deviationPoints = GetYPointByDimension(yConverter, window.CoordinatesConverter, ref topDeviation, ref drawingPoint);
                    var topPoint = deviationPoints.Item1;
                    var bottomPoint = deviationPoints.Item2;
                    mpdDeviationsPointsTop.Add(topPoint);
                    mpdDeviationsPointsBottom.Add(bottomPoint);
                    if (drawingPoint.X >= 0)
                    {
                        MinRendererValue = Math.Min(MinRendererValue, bottomDeviation);
                        MaxRendererValue = Math.Max(MaxRendererValue, topDeviation);
                    }
                }
             
                // Without any band, the VWAP value alone sets the range for this point.
                if (!isAnyDeviationEnabled && !isMdpEnabled && (drawingPoint.X >= 0))
                {
                    MinRendererValue = Math.Min(MinRendererValue, lastVwap.Value);
                    MaxRendererValue = Math.Max(MaxRendererValue, lastVwap.Value);
                }

                // Flush when the next item belongs to another range, including when there is no
                // next item, or when this item lies past toTime, so each range is drawn as its own
                // disconnected set of lines.
                if (lastVwap.RangeIndex != currentVwap?.RangeIndex || isRightSide)
                {
                    // The label anchor is the last vertex; in Colors mode it is the rightmost run
                    // end, starting from (0,0), so any run ending at a positive X replaces it.
                    Point lastVwapPoint = default;
                    if (Settings.VwapLineDrawingMode != VwapVisualModes.Colors)
                    {
                        lastVwapPoint = vwapPoints[vwapPoints.Count - 1];
                        DrawLines(graph, vwapPoints, Settings.LineVwapPen);
                    }
                    else
                    {
                        for (var j = 0; j < downVwapPoints.Count; j++)
                        {
                            var currentPoints = downVwapPoints[j];
                            var currentLastPoint = currentPoints.Count > 0 ? currentPoints[currentPoints.Count - 1] : default(Point);
                            if (currentLastPoint.X > lastVwapPoint.X)
                            {
                                lastVwapPoint = currentLastPoint;
                            }

                            DrawLines(graph, currentPoints, Settings.LineVwapDownPen);
                        }

                        for (var j = 0; j < uptVwapPoints.Count; j++)
                        {
                            var currentPoints = uptVwapPoints[j];
                            var currentLastPoint = currentPoints.Count > 0 ? currentPoints[currentPoints.Count - 1] : default(Point);
                            if (currentLastPoint.X > lastVwapPoint.X)
                            {
                                lastVwapPoint = currentLastPoint;
                            }

                            DrawLines(graph, currentPoints, Settings.LineVwapUpPen);
                        }
                    }

                    if (Settings.ShowVwapLabel)
                    {
                        DrawString(graph, Settings.VwapLabel, lastVwapPoint, Settings.LabelVwapBrush, Settings.LabelVwapFont);
                    }

                    if (isAnyDeviationEnabled)
                    {
                        for (var d = 0; d < Settings.EnabledDeviations.Count; ++d)
                        {
                            var settingsDeviation = Settings.EnabledDeviations[d];
                            var firstTypePoints = firstDeviationsPoints[d];
                            var secondTypePoints = secondDeviationsPoints[d];
                            DrawLines(graph, firstTypePoints, settingsDeviation.LinePen);
                            DrawLines(graph, secondTypePoints, settingsDeviation.LinePen);
                            if(settingsDeviation.ShowLabel)
                            {
                                DrawString(graph, settingsDeviation.Label, firstTypePoints[firstTypePoints.Count - 1], settingsDeviation.LabelBrush, settingsDeviation.LabelFont);
                                DrawString(graph, settingsDeviation.Label, secondTypePoints[secondTypePoints.Count - 1], settingsDeviation.LabelBrush, settingsDeviation.LabelFont);
                            }
                            // The first deviation fills between its own top and bottom lines. Each
                            // later deviation fills two strips, one between its top and the
                            // previous deviation's top and one between the two bottoms, so the
                            // fills form nested rings.
                            if (settingsDeviation.FillArea)
                            {
                                if (d == 0)
                                {
                                    FillArea(graph, firstDeviationsPoints[d], secondDeviationsPoints[d], settingsDeviation.AreaBrush);
                                }
                                else
                                {
                                    var previousFirsPoints = firstDeviationsPoints[d - 1];
                                    var previousSecondPoints = secondDeviationsPoints[d - 1];
                                    FillArea(graph, firstDeviationsPoints[d], previousFirsPoints, settingsDeviation.AreaBrush);
                                    FillArea(graph, secondDeviationsPoints[d], previousSecondPoints, settingsDeviation.AreaBrush);
                                } 
                            }
                        }
                    }

                    if (isMdpEnabled)
                    {
                        DrawLines(graph, mpdDeviationsPointsTop, Settings.LinePermissibleDeviations);
                        DrawLines(graph, mpdDeviationsPointsBottom, Settings.LinePermissibleDeviations);
                    }

                    // The lists are emptied but not removed, so in Colors mode the run counters
                    // keep pointing at existing lists for the next range.
                    vwapPoints.Clear();
                    mpdDeviationsPointsTop.Clear();
                    mpdDeviationsPointsBottom.Clear();
                    foreach (var pointsList in downVwapPoints)
                    {
                        pointsList.Clear();
                    }

                    foreach (var pointsList in uptVwapPoints)
                    {
                        pointsList.Clear();
                    }

                    foreach (var pointsList in firstDeviationsPoints)
                    {
                        pointsList.Clear();
                    }

                    foreach (var pointsList in secondDeviationsPoints)
                    {
                        pointsList.Clear();
                    }
                }
               
                if (isRightSide || currentVwap == null) break;
                lastVwap = currentVwap;
            }

            // Forward extensions are drawn after all ranges so they paint over the VWAP lines, and
            // only once SetVwapAreasForwardExtensions has finished.
            if (Settings.ShowVwapForwardExtension || Settings.ShowDeviationsForwardExtensions)
            {
                if (this.isVwapAreasForwardExtensionsValid)
                {
                    foreach (var vwapAreasBounds in this.vwapAreasGradientForwardExtensions)
                    {
                        // Areas whose VWAP line starts after toTime are skipped. So are lines that
                        // do not overlap the visible span from fromTime to toTime.
                        if (vwapAreasBounds.VwapLineStartTimeTicks <= toTime.Ticks)
                        {
                            foreach (var line in vwapAreasBounds.Lines)
                            {
                                if (line.StartTimeTicks < toTime.Ticks && line.EndTimeTicks > fromTime.Ticks)
                                {
                                    var currentSessionTopBottomPosition = (0f, 0f, 0f);
                                    var previousBottomSessionTopBottomPosition = (0f, 0f, 0f);
                                    // The tuple holds the screen Y of the line's price, the start
                                    // X and the end X.
                                    var topBottomPosition = this.GetBottomTopScreenPositionFromLine(line, xScale, drawByXpos, yConverter, window);

                                    // An end beyond the window is clamped to 10 pixels past its
                                    // right edge.
                                    if (window.Rectangle.Right < topBottomPosition.Item3)
                                    {
                                        topBottomPosition.Item3 = window.Rectangle.Right + 10;
                                    }

                                    switch (line.Type)
                                    {
                                        case VWAPPlotStyle.VwapForwardExtension:
                                            // AreaOffset is 1 for the newest area and grows going
                                            // back, so a setting of 2 shows extensions of the two
                                            // newest areas only. A continue here skips to the next
                                            // line and leaves the value range unchanged.
                                            if (vwapAreasBounds.AreaOffset > this.Settings.VwapForwardExtensions)
                                                continue;

                                            graph.DrawLine(this.Settings.VwapForwardExtensionLinePen, topBottomPosition.Item2, topBottomPosition.Item1, topBottomPosition.Item3, topBottomPosition.Item1);
                                            break;
                                        case VWAPPlotStyle.DeviationForwardExtension:
                                            var deviationLine = line as VwapChartPlotDeviation;
                                            // The deviation settings are looked up by the line's
                                            // RangeIndex; FilterLines has already kept only lines
                                            // whose RangeIndex is in STDForwardExtensionsIds.
                                            var stdSettings = this.Settings.EnabledDeviationsMap[deviationLine.RangeIndex];

                                            if (vwapAreasBounds.AreaOffset > stdSettings.ForwardExtensions)
                                                continue;

                                            // The upper edge comes from the deviation line itself
                                            // and the lower edge from its linked interval.
                                            var upperLine = this.GetBottomTopScreenPositionFromLine(deviationLine, xScale, drawByXpos, yConverter, window);
                                            var bottomLine = this.GetBottomTopScreenPositionFromLine(deviationLine.LinkedInterval, xScale, drawByXpos, yConverter, window);

                                            if (stdSettings.ForwardExtensionsType == STDForwardExtensionsType.Line || stdSettings.ForwardExtensionsType == STDForwardExtensionsType.LineAndArea)
                                            {
                                                graph.DrawLine(stdSettings.ForwardExtensionsPen, upperLine.Item2, upperLine.Item1, upperLine.Item3, upperLine.Item1);
                                                graph.DrawLine(stdSettings.ForwardExtensionsPen, bottomLine.Item2, bottomLine.Item1, bottomLine.Item3, bottomLine.Item1);
                                            }

                                            if(stdSettings.ForwardExtensionsType == STDForwardExtensionsType.Area || stdSettings.ForwardExtensionsType == STDForwardExtensionsType.LineAndArea)
                                            {
                                                // An unlimited deviation fills a single rectangle
                                                // from the upper line's Y down to the lower line's
                                                // Y, spanning the upper line's start and end X.
                                                if(!deviationLine.IsLimited)
                                                {
                                                    var rectangle = new RectangleF(upperLine.Item2, upperLine.Item1, upperLine.Item3 - upperLine.Item2, bottomLine.Item1 - upperLine.Item1);

                                                    graph.FillRectangle(stdSettings.ForwardExtensionsAreaBrush, rectangle);
                                                }
                                                else
                                                {
                                                    // These tuples are all zero at the start of each
                                                    // line's pass, so the limited case takes its inner
                                                    // edges from FirstInterval and LastInterval. It then
                                                    // fills one strip from the upper line to the first
                                                    // interval and another from the last interval to the
                                                    // lower line, each ending at the inner interval's
                                                    // end X.
                                                    var previuosUpper = currentSessionTopBottomPosition.Item1 == 0 && currentSessionTopBottomPosition.Item2 == 0 && currentSessionTopBottomPosition.Item3 == 0 ? GetBottomTopScreenPositionFromLine(deviationLine.FirstInterval, xScale, drawByXpos, yConverter, window) : currentSessionTopBottomPosition;
                                                    var previuosBottom = previousBottomSessionTopBottomPosition.Item1 == 0 && previousBottomSessionTopBottomPosition.Item2 == 0 && previousBottomSessionTopBottomPosition.Item3 == 0 ? GetBottomTopScreenPositionFromLine(deviationLine.LastInterval, xScale, drawByXpos, yConverter, window) : previousBottomSessionTopBottomPosition;
                                                    var rectangle = new RectangleF(upperLine.Item2, upperLine.Item1, previuosUpper.Item3 - upperLine.Item2, previuosUpper.Item1 - upperLine.Item1);

                                                    graph.FillRectangle(stdSettings.ForwardExtensionsAreaBrush, rectangle);

                                                    rectangle = new RectangleF(bottomLine.Item2, previuosBottom.Item1, previuosBottom.Item3 - bottomLine.Item2, bottomLine.Item1 - previuosBottom.Item1);

                                                    graph.FillRectangle(stdSettings.ForwardExtensionsAreaBrush, rectangle);

                                                    if(stdSettings.ForwardExtensionsType == STDForwardExtensionsType.LineAndArea) 
                                                    {
                                                        graph.DrawLine(stdSettings.ForwardExtensionsPen, previuosUpper.Item2, previuosUpper.Item1, previuosUpper.Item3, previuosUpper.Item1);
                                                        graph.DrawLine(stdSettings.ForwardExtensionsPen, previuosBottom.Item2, previuosBottom.Item1, previuosBottom.Item3, previuosBottom.Item1);
                                                    }
                                                    
                                                    currentSessionTopBottomPosition = upperLine;
                                                    previousBottomSessionTopBottomPosition = bottomLine;
                                                }
                                            }

                                            break;
                                        case VWAPPlotStyle.MpdForwardExtension:
                                            graph.DrawLine(this.Settings.LinePermissibleDeviations, topBottomPosition.Item2, topBottomPosition.Item1, topBottomPosition.Item3, topBottomPosition.Item1);
                                            break;
                                    }

                                    // Forward-extension prices widen the painted value range just
                                    // like the regular points do.
                                    this.MinRendererValue = Math.Min(this.MinRendererValue, line.Price);
                                    this.MaxRendererValue = Math.Max(this.MaxRendererValue, line.Price);
                                }
                            }
                        }
                    }
                }
            }

            graph.SmoothingMode = smoothingMode;

            return foundMousePosition;
        }

        /// <summary>
        /// Points are read from last to first and a point is kept only when its X is strictly less
        /// than the point read just before it. Example: Xs 10, 20, 20, 30 read as 30, 20, 20, 10
        /// keep 30, 20 and 10, dropping the repeated 20. If fewer than two points remain, a dot
        /// with a radius equal to the pen width is drawn at the first input point.
        /// </summary>
        private static void DrawLines(Graphics graph, IList<Point> fasterDeviationPoints, Pen pen)
        {
            if (fasterDeviationPoints.Count > 1)
            {
                var points = new List<Point>();
                var lastPoint = Point.Empty;
                for (var i = fasterDeviationPoints.Count - 1; i >= 0; i--)
                {
                    var temp = fasterDeviationPoints[i];
                    if (lastPoint.IsEmpty || temp.X < lastPoint.X)
                    {
                        points.Add(temp);
                    }

                    lastPoint = temp;
                }

                if (points.Count > 1)
                {
                    graph.DrawLines(pen, points.ToArray());
                }
                else
                {
                    graph.FillEllipse(pen.Brush, fasterDeviationPoints[0].X - pen.Width, fasterDeviationPoints[0].Y - pen.Width, pen.Width * 2, pen.Width * 2);
                }
            }
            else if (fasterDeviationPoints.Count == 1)
            {
                graph.FillEllipse(pen.Brush, fasterDeviationPoints[0].X - pen.Width, fasterDeviationPoints[0].Y - pen.Width, pen.Width * 2, pen.Width * 2);
            }
        }

        /// <summary>
        /// Builds a closed shape from a cardinal spline along the first list and back along the
        /// reversed second list, so fill edges are smoothed while band lines are straight
        /// polylines. Nothing is filled unless both lists have at least two points.
        /// </summary>
        private static void FillArea(Graphics graph, IList<Point> fasterPoints, IList<Point> slowerPoints, Brush areaBrush)
        {
            if (fasterPoints.Count > 1 && slowerPoints.Count > 1)
            {
                using (var path = new GraphicsPath())
                {
                    path.AddCurve(fasterPoints.ToArray());
                    path.AddCurve(slowerPoints.Reverse().ToArray());
                    path.CloseFigure();
                    graph.FillPath(areaBrush, path);
                }
            }
        }
        /// <summary>
        /// Places the text so its bottom-right corner sits on the given point, putting labels left
        /// of and above the last vertex.
        /// </summary>
        private static void DrawString(Graphics graph, string text, Point lastPoint, Brush brush, Font font)
        {
            var labelSize = graph.MeasureString(text, font);
            var preparedPoint = new Point(lastPoint.X - (int)labelSize.Width, lastPoint.Y - (int)labelSize.Height);
            graph.DrawString(text, font, brush, preparedPoint);
        }

        /// <summary>
        /// Rebuilds the cache for range indices from FromRangeIndex up to, but not including,
        /// ToRangeIndex. Example: 3 to 6 yields areas 3, 4 and 5 with AreaOffset 3, 2 and 1, and
        /// range indices missing from Areas are skipped. Lines are filtered here using the current
        /// settings, so setting changes only reach the cache on the next call.
        /// </summary>
        public void SetVwapAreasForwardExtensions(VwapHistoryAreasResult result)
        {
            this.isVwapAreasForwardExtensionsValid = false;
            this.vwapAreasGradientForwardExtensions.Clear();

            var from = result.FromRangeIndex;
            var to = result.ToRangeIndex;
            for (var i = from; i < to; i++)
            {
                if (result.Areas.TryGetValue(i, out var grandientArea))
                {
                    var gradientForwardExtension = new VwapGradientForwardExtension(grandientArea.VwapLine.StartTimeTicks);
                    gradientForwardExtension.AreaOffset = to - i;
                    var lines = grandientArea.Lines.Where(this.FilterLines);

                    gradientForwardExtension.Lines.AddRange(lines);
                    this.vwapAreasGradientForwardExtensions.Add(gradientForwardExtension);
                }
            }

            this.isVwapAreasForwardExtensionsValid = true;
        }

        /// <summary>
        /// Drops deviation extensions unless they are shown, are VwapChartPlotDeviation instances
        /// and have a RangeIndex listed in STDForwardExtensionsIds. MPD extensions are kept only in
        /// VwapPlusMpd mode and VWAP extensions only when they are shown. Any line with equal start
        /// and end ticks is dropped as zero length.
        /// </summary>
        private bool FilterLines(VwapChartPlotPoint line)
        {
            if (line.Type == VWAPPlotStyle.DeviationForwardExtension)
            {
                if (!Settings.ShowDeviationsForwardExtensions || !(line is VwapChartPlotDeviation stdPlot))
                    return false;

                if (!this.Settings.STDForwardExtensionsIds.Contains(stdPlot.RangeIndex))
                    return false;
            }

            if (line.Type == VWAPPlotStyle.MpdForwardExtension)
            {
                if (this.Settings.ForwardExtensionsType != VwapForwardExtensionTypes.VwapPlusMpd)
                    return false;
            }
            else if (line.Type == VWAPPlotStyle.VwapForwardExtension)
            {
                if (!Settings.ShowVwapForwardExtension)
                    return false;
            }

            if (line.StartTimeTicks == line.EndTimeTicks)
                return false;

            return true;
        }

        /// <summary>
        /// The series converter is optional; when it is null the raw value goes straight to the
        /// window's Y conversion.
        /// </summary>
        private static double GetScreenValue(double realValue, ChartSeriesDataConverter converter, IChartWindowCoordinatesConverter windowCoordinatesConverter)
        {
            if (converter != null)
                realValue = converter.Calculate(realValue);

            return windowCoordinatesConverter.GetChartY(realValue);
        }

        /// <summary>
        /// Returns a symmetrical two points to a given one.
        /// </summary>
        private static (Point, Point) GetYPointByDimension(ChartSeriesDataConverter yConverter, IChartWindowCoordinatesConverter windowCoordinatesConverter, ref double deviation, ref Point point)
        {
            // The ref parameters are only read, never written back.
            var poindDiff = Math.Abs((int)Math.Round(GetScreenValue(deviation, yConverter, windowCoordinatesConverter)) - point.Y);
            var topPoint = new Point { X = point.X, Y = point.Y - poindDiff };
            var bottomPoint = new Point { X = point.X, Y = point.Y + poindDiff };

            return (topPoint, bottomPoint);
        }

        /// <summary>
        /// Searches the whole history; the caller must ensure the data is not empty, because the
        /// upper bound would otherwise be -1.
        /// </summary>
        internal static int GetIndexByTime(DateTime time, HistoricalData data, SeekOriginHistory originHistory)
        {
            return GetIndexByTime(time.Ticks, data, originHistory, 0, data.Count - 1);
        }

        /// <summary>
        /// Recursive search
        /// </summary>
        private static int GetIndexByTime(long ticks, HistoricalData data, SeekOriginHistory originHistory, int minIndex, int maxIndex)
        {
            var diff = maxIndex - minIndex;
            if (diff >= 2)
            {
                var halfIndex = minIndex + diff / 2;
                if (data[halfIndex, originHistory].TicksLeft > ticks)
                {
                    return GetIndexByTime(ticks, data, originHistory, minIndex, halfIndex);
                }

                return GetIndexByTime(ticks, data, originHistory, halfIndex, maxIndex);
            }

            if (data[minIndex, originHistory].TicksLeft >= ticks)
            {
                return minIndex;
            }

            return maxIndex;
        }

        /// <summary>
        /// The returned tuple is (screen Y, start X, end X). The start is the bar centre of
        /// StartTimeTicks, clamped to 10 pixels left of the window when it falls outside.
        /// </summary>
        private (float, float, float) GetBottomTopScreenPositionFromLine(VwapChartPlotPoint line, float xScale, float originalX, ChartSeriesDataConverter yConverter, ChartWindow window)
        {
            var valueBottom = (float)GetScreenValue(line.Price, yConverter, window.CoordinatesConverter);
            var fromX = (float)window.PointsConverter.GetScreenX(line.StartTimeTicks) + xScale / 2;

            if (window.Rectangle.X > fromX)
            {
                fromX = window.Rectangle.X - 10;
            }

            // The end is the bar centre of EndTimeTicks only when ExtendUntilIntersections is on
            // and the line has a finite end; otherwise it is the right end that Draw computed.
            var toY = Settings.ExtendUntilIntersections && line.EndTimeTicks != DateTime.MaxValue.Ticks ? (float)window.PointsConverter.GetScreenX(line.EndTimeTicks) + xScale / 2 : originalX;

            return (valueBottom, fromX, toY);
        }

        #region IDisposable Support

        /// <summary>
        /// The body is empty, so disposing releases neither Settings nor the cached extension list.
        /// </summary>
        public void Dispose()
        {
        }

        #endregion IDisposable Support
    }

    /// <summary>
    /// One cached forward-extension area: the start tick of its VWAP line, its filtered lines, and
    /// its distance from the newest range.
    /// </summary>
    internal class VwapGradientForwardExtension
    {
        public long VwapLineStartTimeTicks { get; private set; }

        public List<VwapChartPlotPoint> Lines { get; private set; }
        /// <summary>
        /// Set to ToRangeIndex minus the area's range index, so the newest area has 1; Draw
        /// compares it with the configured extension counts.
        /// </summary>
        public int AreaOffset { get; set; }

        public VwapGradientForwardExtension(long startTime)
        { 
            this.VwapLineStartTimeTicks = startTime;
            this.Lines = new List<VwapChartPlotPoint>();
        }
    }
}
