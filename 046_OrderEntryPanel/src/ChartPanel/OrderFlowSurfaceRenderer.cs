/*
 * Draws a depth-of-market overlay on a tick chart: each visible bar gets the Level 2 book captured
 * for it, grouped into price rows and drawn either as bid/ask bars or as colored cells. Level 2
 * and history events only raise a flag. A polled TickAsync then snapshots the book at most once
 * per refresh interval into a cache keyed by each bar's TicksLeft. Draw reads that cache for the
 * bars on screen, and FindMinMax reads it to give the autoscale its price range. The Settings
 * property reads and writes the user options by name, and ThemeChanged supplies the font and
 * default colors.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

namespace ChartPanel;

public class OrderFlowSurfaceRenderer : TradingPlatform.PresentationLayer.Renderers.Chart.ChartBaseRenderer
{
    /// <summary>
    /// Book snapshots keyed by a bar's TicksLeft. Several bars can point to one shared Items list
    /// when a single snapshot is copied to bars that were added since the last update.
    /// </summary>
    private readonly Dictionary<long, OrderFlowSurfaceRendererCacheItem> cacheData;

    private TradingPlatform.BusinessLayer.Symbol symbol;

    private readonly TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;

    private SolidBrush bidBrush = new SolidBrush(Color.Empty);

    private SolidBrush askBrush = new SolidBrush(Color.Empty);

    private Pen bidNewPen = new Pen(Color.Empty);

    private Pen askNewPen = new Pen(Color.Empty);

    private SolidBrush fontBrush = new SolidBrush(Color.Empty);

    public bool AbbreviateVolumes;

    /// <summary>
    /// Selects the drawing path in Draw: Gradient (the default) fills cells with color strength,
    /// and Histogram draws bar lengths.
    /// </summary>
    private ColoringScheme ColoringScheme = ColoringScheme.Gradient;

    /// <summary>
    /// In Custom aggregation mode this replaces the measured maximum volume as the full-scale value
    /// for bar length and color strength.
    /// </summary>
    private double AggregationValue = 1;

    /// <summary>
    /// Passed as LevelsCount when the aggregated book is requested, so it caps how many price
    /// levels each snapshot holds.
    /// </summary>
    private int NumberOfLevels = 10;

    public bool ShowVolumeMarkers { get; set; } = true;

    public bool AllowAggregation { get; set; } = true;

    /// <summary>
    /// Moves the NewLevel2 subscription from the old symbol to the new one, so only the current
    /// symbol's book raises update requests.
    /// </summary>
    private TradingPlatform.BusinessLayer.Symbol Symbol
    {
        get => symbol;
        set
        {
            if (symbol is not null)
            {
                symbol.NewLevel2 -= Symbol_NewLevel2;
            }

            symbol = value;

            if (symbol is not null)
            {
                symbol.NewLevel2 += Symbol_NewLevel2;
            }
        }
    }

    private TradingPlatform.PresentationLayer.Renderers.Chart.CashItem cashItem;

    /// <summary>
    /// TickAsync skips all work while this is true. The CashItem setter always leaves it false.
    /// </summary>
    private bool allowUpdateOnEachQuote;

    private long lastQuoteTime;

    /// <summary>
    /// Minimum gap between snapshots, in DateTime ticks; the constructor sets it to 500 ms.
    /// </summary>
    private readonly long FRefreshTime;

    private bool FNeedsUpdate;

    /// <summary>
    /// Number of history bars at the last snapshot. -1 means no snapshot has been taken since the
    /// cash item changed, so only the current bar gets the next one.
    /// </summary>
    private int prevCount = -1;

    /// <summary>
    /// Assigning a new item always drops the old subscriptions, the symbol and every cached
    /// snapshot first. The item is kept only when its aggregation is named "Tick"; otherwise the
    /// renderer is left with no data and Draw returns at once.
    /// </summary>
    public TradingPlatform.PresentationLayer.Renderers.Chart.CashItem CashItem
    {
        get => cashItem;
        set
        {
            if (cashItem is not null)
            {
                cashItem.HistoryExpanded -= CashItem_HistoryExpanded;
            }

            cashItem = null;
            Symbol = null;
            cacheData.Clear();

            prevCount = -1;
            allowUpdateOnEachQuote = false;

            if (value is null || value.historicalData.Aggregation.Name != "Tick")
            {
                return;
            }

            cashItem = value;
            if (cashItem is not null)
            {
                cashItem.HistoryExpanded += CashItem_HistoryExpanded;
                Symbol = cashItem.historicalData.Symbol;
            }

            allowUpdateOnEachQuote = false;
        }
    }

    /// <summary>
    /// Reached when older bars are loaded. Only the update flag is set, so the next TickAsync pass
    /// does the work.
    /// </summary>
    private void CashItem_HistoryExpanded(TradingPlatform.PresentationLayer.Renderers.Chart.CashItem cashItem, int oldLength, int newLength)
    {
        UpdateCache();
    }

    public DomSurfaceSettings OrderFlowRendererSettings { get; set; }

    /// <summary>
    /// Each color setter disposes the current GDI+ brush or pen and builds a new one, because a
    /// brush's color cannot be changed in place here.
    /// </summary>
    private Color BidColor
    {
        get => bidBrush.Color;
        set
        {
            bidBrush?.Dispose();
            bidBrush = new SolidBrush(value);
        }
    }

    private Color AskColor
    {
        get => askBrush.Color;
        set
        {
            askBrush?.Dispose();
            askBrush = new SolidBrush(value);
        }
    }

    private Color BidNewColor
    {
        get => bidNewPen.Color;
        set
        {
            bidNewPen?.Dispose();
            bidNewPen = new Pen(value);
        }
    }

    private Color AskNewColor
    {
        get => askNewPen.Color;
        set
        {
            askNewPen?.Dispose();
            askNewPen = new Pen(value);
        }
    }

    /// <summary>
    /// A single setting that drives both the bid and ask "level changed" pens. Reading it returns
    /// the bid pen's color.
    /// </summary>
    private Color LevelChangedColor
    {
        get => BidNewColor;
        set
        {
            BidNewColor = value;
            AskNewColor = value;
        }
    }

    private Color FontColor
    {
        get => fontBrush.Color;
        set
        {
            fontBrush?.Dispose();
            fontBrush = new SolidBrush(value);
        }
    }

    public OrderFlowSurfaceRenderer(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
    {
        this.UseInAutoScale = true;
        // 500 ms expressed in ticks, because IsItTimeToUpdate compares raw DateTime tick counts.
        this.FRefreshTime = TimeSpan.FromMilliseconds(500).Ticks;
        this.cacheData = [];
        this.chart = chart;
    }

    /// <summary>
    /// Any book change for the subscribed symbol only requests an update, so bursts of quotes
    /// produce at most one snapshot per refresh interval.
    /// </summary>
    private void Symbol_NewLevel2(TradingPlatform.BusinessLayer.Symbol symbol, TradingPlatform.BusinessLayer.Level2Quote level2,
        TradingPlatform.BusinessLayer.DOMQuote dom)
    {
        UpdateCache();
    }

    /// <summary>
    /// Builds a list of price rows visible in the window, turns each visible bar's cached book into
    /// per-row bid or ask volumes, then draws the columns. Any exception during this is caught and
    /// discarded, which leaves the frame as drawn so far.
    /// </summary>
    public override void Draw(Graphics gr, TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow window,
        TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindowsContainerBase windowsContainer,
        object advParams = null)
    {
        try
        {
            if (cashItem is null)
            {
                return;
            }

            // Needs the chart passed in the advanced parameters, because that chart provides the
            // screen-slot to bar-index mapping.
            if (advParams is not TradingPlatform.PresentationLayer.Renderers.Chart.ChartRendererDrawingAdvancedParams param ||
                param.EvnorixChart is null)
            {
                return;
            }

            TradingPlatform.PresentationLayer.Renderers.Chart.ChartCashItemSeries ccis = param.EvnorixChart.MainCashItemSeries;
            List<TradingPlatform.PresentationLayer.Renderers.Chart.ChartCashItemSeriesCacheScreenData> csd = ccis.ChartScreenData;

            Rectangle clientRect = window.ClientRectangle;
            gr.SetClip(clientRect);

            // Each screen slot is scX pixels wide. Columns are placed from the right edge of the
            // client area leftward.
            int scX = (int)window.XScale;

            double xCoord = clientRect.Right - scX;

            ChartMainPriceRenderer.ProcessBarWidth(window, out _, out _);

            // Row height in price units: the price-scale label step, or the tick size when
            // aggregation is off.
            var step = CalculateStep(window, param);

            // Snaps the window's lowest price to a multiple of step, so rows line up with the
            // price scale.
            decimal firstPrice = CalcStart(step, window.FminFloatY);

            List<decimal> drawingsOfY = new();
            List<decimal> allPricesY = new();

            // Walks the row grid from the snapped start to three steps above the window top. Only
            // rows that land inside the client area are kept.
            for (decimal currentPriceLevel = firstPrice; currentPriceLevel <= (decimal)window.FmaxFloatY + 3 * step; currentPriceLevel += step)
            {
                // Distance of the row from the bottom edge in pixels; it is negative for rows
                // above the bottom. For example, with Bottom 400 and Height 300, a row at screen Y
                // 250 gives -150 and is kept. Y 400 gives 0 and is dropped, and Y 100 gives -300,
                // which fails Height + dValue > 0, so it is dropped too.
                double dValue = Math.Round(window.PointsConverter.GetScreenY((double)currentPriceLevel)) - clientRect.Bottom;

                if (clientRect.Height + dValue > 0 && dValue < 0)
                {
                    decimal priceLevel = currentPriceLevel;

                    // On relative or logarithmic scales the grid value is in chart units, so it is
                    // converted back to a real price for matching against book prices. The grid
                    // value itself is still kept for screen placement.
                    switch (ccis.settings.DataType)
                    {
                        case ChartCashItemSeriesDataType.Relative:
                        {
                            priceLevel = (decimal)param.MainPriceRenderer.cashSettings.relativeDataConverter
                                .Revert((double)currentPriceLevel);
                            break;
                        }

                        case ChartCashItemSeriesDataType.Logarithmic:
                        {
                            priceLevel = (decimal)param.MainPriceRenderer.cashSettings.logDataConverter.Revert((double)currentPriceLevel);
                            break;
                        }
                    }

                    // The two lists stay parallel: drawingsOfY holds real prices for bucketing,
                    // and allPricesY holds chart values used as draw keys.
                    drawingsOfY.Add(priceLevel);
                    allPricesY.Add(currentPriceLevel);
                }
            }

            // Largest and smallest non-zero row volume across all visible columns, used to scale
            // the drawing.
            double max = 0;
            double min = double.MaxValue;

            Rectangle drawRect = new(0, 0, 0, 0);

            List<AggregationLevel2Data> toHistogram = new();

            // Screen slots are visited right to left, so toHistogram[0] is the rightmost column
            // drawn.
            for (int index = csd.Count - 1; index >= 0; index--)
            {
                // Slots with no bar, or bars without a cached snapshot, still use up their width
                // so later columns keep their positions.
                if (csd[index].BaseIntervalIndex == -1)
                {
                    xCoord -= scX;
                    continue;
                }
                var item = cashItem.historicalData[csd[index].BaseIntervalIndex] as TradingPlatform.BusinessLayer.HistoryItem;
                if (item is null || !cacheData.TryGetValue(item.TicksLeft, out var aggregations))
                {
                    xCoord -= scX;
                    continue;
                }

                AggregationLevel2Data toList = new();

                int aggregationIterator = 0;
                // Skips book entries priced below the lowest visible row. The merge that follows
                // reads the entries in list order and relies on them being in ascending price.
                while (aggregationIterator < aggregations.Items.Count && (decimal)aggregations.Items[aggregationIterator].Price < drawingsOfY[0])
                {
                    aggregationIterator++;
                }

                for (int drawingIterator = 0; drawingIterator < drawingsOfY.Count; drawingIterator++)
                {
                    if (aggregationIterator >= aggregations.Items.Count)
                    {
                        break;
                    }

                    // Rows below the cheapest book entry cannot receive volume.
                    if ((decimal)aggregations.Items[0].Price > drawingsOfY[drawingIterator])
                    {
                        continue;
                    }

                    // Sums every entry priced above the previous row and at or below this one. For
                    // rows 100, 100.5 and 101 with entries 100.2 bid 5, 100.4 bid 3 and 100.7 ask
                    // 2: row 100 gets nothing, row 100.5 gets bid 8 and row 101 gets ask 2.
                    double sumSize = 0;
                    int side = 1;
                    while (aggregationIterator < aggregations.Items.Count &&
                           (decimal)aggregations.Items[aggregationIterator].Price <= drawingsOfY[drawingIterator])
                    {
                        sumSize += aggregations.Items[aggregationIterator].Volume;
                        // The row's side is that of the last entry merged into it, so a row
                        // holding both sides is drawn as the side with the higher price.
                        side = aggregations.Items[aggregationIterator].Side;
                        aggregationIterator++;
                    }

                    if (sumSize > max)
                    {
                        max = sumSize;
                    }

                    if (sumSize > 0 && sumSize < min)
                    {
                        min = sumSize;
                    }

                    if (sumSize != 0)
                    {
                        if (side == 1)
                        {
                            toList.bidDrawData.Add((double)allPricesY[drawingIterator], sumSize);
                        }
                        else
                        {
                            toList.askDrawData.Add((double)allPricesY[drawingIterator], sumSize);
                        }
                    }
                }

                // Columns where no row received volume are left out of the draw list.
                if ((0 != toList.askDrawData.Count) || (0 != toList.bidDrawData.Count))
                {
                    toList.X = (int)xCoord;
                    toHistogram.Add(toList);
                }

                xCoord -= scX;
            }

            // Row height in pixels is the price step times the vertical scale. For example, a step
            // of 0.25 at 40 px per unit gives 10 px.
            double height = (double)step * window.YScale;
            // In Custom mode the user's value sets the full scale instead of the largest visible
            // volume.
            if (this.AggregationMode == AggregationMode.Custom)
            {
                max = AggregationValue;
            }

            // Histogram rows use 90% of the row height, leaving a gap between neighbouring rows.
            if (ColoringScheme == ColoringScheme.Histogram)
            {
                height *= 0.9;

                for (int section = toHistogram.Count - 1; section >= 0; section--)
                {
                    DrawHistogramData(gr, clientRect, window, toHistogram, true, section, height, max, scX, drawRect);
                    DrawHistogramData(gr, clientRect, window, toHistogram, false, section, height, max, scX, drawRect);
                }
            }
            else if (ColoringScheme == ColoringScheme.Gradient)
            {
                // Gradient cells use one pixel less than the row height, but never less than 2 px.
                height -= 1;
                height = Math.Max(2, height);

                // Columns are drawn from leftmost to rightmost, so the rightmost column and its
                // volume labels are painted last.
                for (int section = toHistogram.Count - 1; section >= 0; section--)
                {
                    DrawGradientData(gr, window, toHistogram, true, section, height, max, min, scX);
                    DrawGradientData(gr, window, toHistogram, false, section, height, max, min, scX);
                }
            }
        }
        catch
        {}
    }

    /// <summary>
    /// Fills one cell per row of the chosen side in column i. The color's alpha comes from volume /
    /// maxVolume, then the color is picked by the coloring mode in the settings, or by the theme's
    /// bid/ask colors when there are no settings.
    /// </summary>
    private void DrawGradientData(Graphics gr, TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow window, List<AggregationLevel2Data> allData,
        bool isBid, int i, double height, double maxVolume, double minVolume, int scX)
    {
        var data = allData[i];

        var workingOn = isBid ? data.bidDrawData : data.askDrawData;

        // Custom mode measures volumes in lots, so the minimum is converted the same way.
        // maxVolume is already the user value and is not divided.
        if (AggregationMode == AggregationMode.Custom)
        {
            minVolume /= this.symbol.LotSize;
        }

        foreach (var item in workingOn)
        {
            double y = window.PointsConverter.GetScreenY(item.Key);
            RectangleF drawRect = new(data.X, (float)(y - (height / 2)), scX, (float)height);

            double volume = item.Value;
            if (AggregationMode == AggregationMode.Custom)
            {
                volume /= this.symbol.LotSize;
            }

            // Linear opacity: half of the maximum volume gives alpha 127.5, and volumes above
            // maxVolume are capped to 255 below.
            var percentage = volume / maxVolume;
            var alpha = percentage * 255;

            // The BichromeYellowPink mode always draws fully opaque cells.
            if (OrderFlowRendererSettings is not null && OrderFlowRendererSettings.Level2ColoringMode == TradesOrderFlowLevel2ColoringMode.BichromeYellowPink)
            {
                alpha = 255;
            }

            // Alpha is held in 1..255 so Color.FromArgb gets a valid value.
            alpha = Math.Max(1, alpha);
            alpha = Math.Min(255, alpha);

            // Contrast fades weak rows further. With a contrast of 60 the border is 0.4. A row at
            // 0.2 gives 0.2 / 0.4 * 4 = 2, so the divisor is 5 - 2 + 1 = 4 and alpha 51 becomes
            // 12.75. The divisor runs from 6 at zero volume to 2 at the border.
            if (OrderFlowRendererSettings is not null && OrderFlowRendererSettings.DomLevelsContrast > 0)
            {
                double borderPercentage = (100 - OrderFlowRendererSettings.DomLevelsContrast) / 100d;
                if (percentage <= borderPercentage)
                {
                    double borderValue = percentage / borderPercentage * 4;
                    borderValue = 5d - borderValue + 1d;

                    alpha = alpha / borderValue;
                    alpha = Math.Max(1, alpha);
                }
            }

            // With no settings object the theme bid/ask colors are used.
            if (OrderFlowRendererSettings is null || OrderFlowRendererSettings.Level2ColoringMode == TradesOrderFlowLevel2ColoringMode.Bichrome)
            {
                if (OrderFlowRendererSettings is null)
                {
                    using SolidBrush sb = new((Color.FromArgb((int)alpha, isBid ? BidColor : AskColor)));
                    gr.FillRectangle(sb, drawRect);
                }
                else
                {
                    using SolidBrush sb = new((Color.FromArgb((int)alpha,
                        isBid ? OrderFlowRendererSettings.BichromeBuyColor.Color : OrderFlowRendererSettings.BichromeSellColor.Color)));
                    gr.FillRectangle(sb, drawRect);
                }
            }
            else if (OrderFlowRendererSettings.Level2ColoringMode == TradesOrderFlowLevel2ColoringMode.Monochrome)
            {
                using SolidBrush sb = new((Color.FromArgb((int)alpha, OrderFlowRendererSettings.MonochromeColor.Color)));
                gr.FillRectangle(sb, drawRect);
            }
            else // Heatmap
            {
                // Any mode other than Bichrome and Monochrome, including BichromeYellowPink, takes
                // this path. It splits min..max into four bands and blends between neighbouring
                // heatmap colors. With min 10 and max 50 the bands break at 20, 30 and 40, so a
                // volume of 35 falls halfway between colors 3 and 4.
                double interval = (maxVolume - minVolume) / 4d;

                double color1border = minVolume + interval * 1;
                double color2border = minVolume + interval * 2;
                double color3border = minVolume + interval * 3;

                if (volume < color1border)
                {
                    double localPercentage = (volume - minVolume) / interval;

                    using SolidBrush sb = new((Color.FromArgb((int)alpha, GetGradientColor(OrderFlowRendererSettings.HeatmapColor1,
                        OrderFlowRendererSettings.HeatmapColor2, localPercentage))));
                    gr.FillRectangle(sb, drawRect);
                }
                else if (volume >= color1border && volume < color2border)
                {
                    double localPercentage = (volume - color1border) / interval;

                    using SolidBrush sb = new((Color.FromArgb((int)alpha, GetGradientColor(OrderFlowRendererSettings.HeatmapColor2,
                        OrderFlowRendererSettings.HeatmapColor3, localPercentage))));
                    gr.FillRectangle(sb, drawRect);
                }
                else if (volume >= color2border && volume < color3border)
                {
                    double localPercentage = (volume - color2border) / interval;

                    using SolidBrush sb = new((Color.FromArgb((int)alpha, GetGradientColor(OrderFlowRendererSettings.HeatmapColor3,
                        OrderFlowRendererSettings.HeatmapColor4, localPercentage))));
                    gr.FillRectangle(sb, drawRect);
                }
                else
                {
                    double localPercentage = (volume - color3border) / interval;

                    using SolidBrush sb = new((Color.FromArgb((int)alpha, GetGradientColor(OrderFlowRendererSettings.HeatmapColor4,
                        OrderFlowRendererSettings.HeatmapColor5, localPercentage))));
                    gr.FillRectangle(sb, drawRect);
                }
            }

            // Volume labels are drawn only for toHistogram[0], the rightmost column, just past its
            // right edge.
            if (ShowVolumeMarkers && i == 0) // only for the top
            {
                DrawPlate(gr, item.Value, data.X + scX + 10, y);
            }
        }
    }

    /// <summary>
    /// Blends each ARGB channel linearly and truncates the result. For example, black at alpha 0
    /// blended toward red at alpha 255 with 0.5 gives A 127 and R 127.
    /// </summary>
    private static Color GetGradientColor(Color color1, Color color2, double percent)
    {
        // NaN, as from 0/0 when all volumes are equal in heatmap mode, is treated as 0. Values
        // outside 0..1, such as volumes beyond the maximum, are clamped.
        percent = double.IsNaN(percent) ? 0d : Math.Clamp(percent, 0d, 1d);
        double aDelta = color1.A + percent * (color2.A - color1.A);
        double rDelta = color1.R + percent * (color2.R - color1.R);
        double gDelta = color1.G + percent * (color2.G - color1.G);
        double bDelta = color1.B + percent * (color2.B - color1.B);

        return Color.FromArgb((int)aDelta, (int)rDelta, (int)gDelta, (int)bDelta);
    }

    /// <summary>
    /// Draws one bar per row of the chosen side in column i: bid bars grow upward from the row's Y
    /// and ask bars grow downward. A vertical line in the "level changed" color marks rows whose
    /// volume differs from the same price in the next entry of allData, which is the column drawn
    /// to its left.
    /// </summary>
    private void DrawHistogramData(Graphics gr, Rectangle clientRect, TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow window, List<AggregationLevel2Data> allData,
        bool isBid, int i, double maxHeight, double maxVolume, int scX, Rectangle lastPriceRect)
    {
        var data = allData[i];

        bool drawLine = false;
        Dictionary<double, double> prev = null;

        foreach (var volume in isBid ? data.bidDrawData : data.askDrawData)
        {
            double item = volume.Value;
            if (AggregationMode == AggregationMode.Custom)
            {
                item /= this.symbol.LotSize;
            }

            drawLine = false;

            // The leftmost column, the last in the list, has nothing to compare with, so it never
            // gets a change line.
            if (i != allData.Count - 1)
            {
                prev = isBid ? allData[i + 1].bidDrawData : allData[i + 1].askDrawData;

                if (prev.ContainsKey(volume.Key))
                {
                    drawLine = prev[volume.Key] != volume.Value;
                }
            }

            int y = (int)(window.PointsConverter.GetScreenY(volume.Key));

            // y-size - size of candle (histogram y size)
            double size = item * maxHeight / maxVolume;

            // Bar length is proportional to volume and held between 1 px and the row height. For
            // example, with maxHeight 9, maxVolume 100 and volume 40 the size is 3.6, truncated to
            // 3 px.
            size = Math.Max(size, 1);
            size = Math.Min(size, maxHeight);

            // Bid rectangles start size pixels above y so they end on the row line, while ask
            // rectangles start on it.
            Rectangle drawRect = new(data.X, (int)(y - (isBid ? size : 0)), scX, (int)size);
            gr.FillRectangle((isBid ? bidBrush : askBrush), drawRect);

            if (drawLine)
            {
                gr.DrawLine(isBid ? bidNewPen : askNewPen, drawRect.X, drawRect.Y, drawRect.X, drawRect.Bottom);
            }

            if (ShowVolumeMarkers && i == 0) // only for the top
            {
                DrawPlate(gr, volume.Value, data.X + scX + 10, y);
            }
        }
    }

    private Font Font;

    private Color GrayColor;

    private AggregationMode AggregationMode = AggregationMode.Auto;

    /// <summary>
    /// Writes the formatted quantity to the right of a column, centered vertically on the row. It
    /// uses Font, which is assigned only in ThemeChanged, and does nothing without a symbol.
    /// </summary>
    private void DrawPlate(Graphics gr, double volume, int x, double priceY)
    {
        if (symbol is null)
        {
            return;
        }

        var text = chart.FormattedValueProvider.FormatQuantity(volume, symbol, Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType));

        SizeF sizeText = gr.MeasureString(text, Font);

        // The box is 10 px wider than the measured text so the centered label has padding on both
        // sides.
        Rectangle rect = new(x, (int)(priceY - (sizeText.Height / 2)), (int)sizeText.Width + 10, (int)sizeText.Height);
        gr.DrawString(text, Font, fontBrush, rect, Utils.StringFormatCenterCenter);
    }

    /// <summary>
    /// Without aggregation each row is one tick. Otherwise the step comes from the price scale's
    /// own step logic, with label spacing of font size + 18 px, and is then corrected against the
    /// tick size and the series' data type, so rows follow the axis labels.
    /// </summary>
    private decimal CalculateStep(TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow window, ChartRendererDrawingAdvancedParams param)
    {
        if (!AllowAggregation)
        {
            return param.Symbol is null ? decimal.Zero : (decimal)param.Symbol.TickSize;
        }

        var primaryRenderer = window.PriceScaleRenderer;
        int fontSize = (int)primaryRenderer.PriceScaleSettings.PriceScaleFont.Size;

        var step = primaryRenderer.CalcScaleStep(window.FmaxFloatY, window.FminFloatY,
            primaryRenderer.MaxC, primaryRenderer.MinC, fontSize + 18, (decimal?)param.Symbol?.TickSize);

        var minStep = param.Symbol is not null ? (double)param.Symbol.TickSize : 0;
        step = primaryRenderer.CorrectStep(step, param.Symbol,
            minStep,
            param.MainPriceRenderer.Series is not null
                ? ((ChartCashItemSeries)param.MainPriceRenderer.Series).settings.DataType
                : ChartCashItemSeriesDataType.Absolute);

        return (decimal)step;
    }

    /// <summary>
    /// Rounds minV to the nearest multiple of step. For a step of 0.25 and minV 101.13: 101.13 * 4
    /// = 404.52, which rounds to 405, and 405 / 4 gives 101.25. The result can therefore be above
    /// minV.
    /// </summary>
    private decimal CalcStart(decimal step, double minV)
    {
        decimal start = decimal.One / step;
        return Math.Round((decimal)minV * start) / start;
    }

    /// <summary>
    /// Meant to be polled. It takes a snapshot only when an update was requested and more than
    /// FRefreshTime has passed since lastQuoteTime.
    /// </summary>
    public void TickAsync()
    {
        if (CashItem is null || symbol is null || allowUpdateOnEachQuote)
        {
            return;
        }

        if (FNeedsUpdate && IsItTimeToUpdate(out long now))
        {
            int count = CashItem.historicalData.Count;
            // Snapshots the newest bar and copies it back to bars added since the last pass, then
            // records the bar count for the next pass.
            UpdateCache(count - 1, prevCount);
            this.prevCount = count;
        }
    }

    /// <summary>
    /// Only sets the request flag, and only when there is a cash item with history and a symbol.
    /// The snapshot itself happens in TickAsync.
    /// </summary>
    private void UpdateCache()
    {
        if (CashItem is null || CashItem.historicalData.Count == 0 || symbol is null)
        {
            return;
        }

        FNeedsUpdate = true;
    }

    /// <summary>
    /// Takes the aggregated book (bids marked side 1, asks side 0), sorts it, and stores it under
    /// the bar at index. When prevCount is positive, the same list is also stored for older bars
    /// down to prevCount - 1. For example, with index 102 and prevCount 100, bars 101, 100 and 99
    /// receive copies.
    /// </summary>
    private void UpdateCache(int index, int prevCount)
    {
        var item = cashItem.historicalData[index] as TradingPlatform.BusinessLayer.HistoryItem;
        if (item is null)
        {
            return;
        }

        // Asks the symbol's depth of market for up to NumberOfLevels levels aggregated by price.
        TradingPlatform.BusinessLayer.DepthOfMarketAggregatedCollections l2 = Symbol.DepthOfMarket.GetDepthOfMarketAggregatedCollections(new GetDepthOfMarketParameters()
        {
            GetLevel2ItemsParameters = new GetLevel2ItemsParameters()
            {
                AggregateMethod = AggregateMethod.ByPrice,
                LevelsCount = NumberOfLevels,
            },
        });

        OrderFlowSurfaceRendererCacheItem aggregation = new() { Time = item.TicksLeft };

        foreach (TradingPlatform.BusinessLayer.Level2Item bids in l2.Bids)
        {
            aggregation.Items.Add(new Level2ChartItem(bids.Price, bids.Size, 1));
        }
        foreach (TradingPlatform.BusinessLayer.Level2Item asks in l2.Asks)
        {
            aggregation.Items.Add(new Level2ChartItem(asks.Price, asks.Size, 0));
        }

        // Sorting uses Level2ChartItem's default comparison. Draw's row merge depends on this
        // order.
        aggregation.Items.Sort();

        // Indexer assignment replaces an existing snapshot for the same bar instead of throwing on
        // a duplicate key.
        cacheData[item.TicksLeft] = aggregation;

        try
        {
            if (prevCount > 0)
            {
                while (index >= prevCount)
                {
                    index -= 1;

                    var itemInner = cashItem.historicalData[index] as TradingPlatform.BusinessLayer.HistoryItem;
                    if (itemInner is null)
                    {
                        continue;
                    }

                    OrderFlowSurfaceRendererCacheItem itemBase = new()
                    {
                        Time = itemInner.TicksLeft,
                    };
                    // The copy gets its own Time but points to the same Items list, so every bar
                    // filled here shares one list instance.
                    itemBase.Items = aggregation.Items;

                    cacheData[itemInner.TicksLeft] = itemBase;
                }
            }
        }
        catch (Exception error)
        {
            Core.Instance.Loggers.Log(error);
        }
    }

    /// <summary>
    /// Returns true when more than FRefreshTime ticks separate the current UTC time from
    /// lastQuoteTime. The current time is also handed back through now.
    /// </summary>
    private bool IsItTimeToUpdate(out long now)
    {
        now = Core.Instance.TimeUtils.DateTimeUtcNow.Ticks;
        if (now - lastQuoteTime > FRefreshTime)
        {
            return true;
        }

        return false;
    }

    /// <summary>
    /// Refreshes the font and all brushes and pens from the selected theme. Drawing labels depends
    /// on this having run, since Font is set only here.
    /// </summary>
    public override void ThemeChanged(bool applyToTable)
    {
        base.ThemeChanged(applyToTable);

        Font = TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.Regular9F;

        FontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

        BidColor = Application.Instance.Themes.SelectedTheme.BuyColor;
        AskColor = Application.Instance.Themes.SelectedTheme.SellColor;

        GrayColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

        // Theme defaults for the change-marker pens. A LevelChangedColor setting applied later
        // replaces both.
        BidNewColor = Application.Instance.Themes.SelectedTheme.WarningColor;
        AskNewColor = Application.Instance.Themes.SelectedTheme.WarningColor;
    }

    /// <summary>
    /// Gives autoscale the price range of the cached books for the bars on screen, so the whole
    /// overlay stays visible. It falls back to the base range when nothing is cached or when any
    /// step throws.
    /// </summary>
    public override bool FindMinMax(out double min, out double max, TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow window)
    {
        try
        {
            if (this.cacheData == null || this.cacheData.Count == 0)
            {
                return base.FindMinMax(out min, out max, window);
            }

            min = double.MaxValue;
            max = double.MinValue;

            // Maps each visible screen slot to its bar's TicksLeft, the same key used by the
            // cache.
            var screenData = chart.MainCashItemSeries.ChartScreenData;

            List<long> times = [];
            for (int i = 0; i < screenData.Count; i++)
            {
                if (screenData[i].BaseIntervalIndex != -1)
                {
                    var item = cashItem.historicalData[screenData[i].BaseIntervalIndex] as TradingPlatform.BusinessLayer.HistoryItem;
                    times.Add(item.TicksLeft);
                }
            }

            foreach (var time in times)
            {
                if (cacheData.TryGetValue(time, out var aggregations))
                {
                    if (aggregations.Min < min)
                    {
                        min = aggregations.Min;
                    }

                    if (aggregations.Max > max)
                    {
                        max = aggregations.Max;
                    }
                }
            }

            // Two ticks of padding are added to the top only when at least one visible bar had
            // cached data.
            if (min != double.MaxValue && max != double.MinValue)
            {
                max += 2 * symbol.TickSize;
            }

            return true;
        }
        catch
        {
            return base.FindMinMax(out min, out max, window);
        }
    }

    /// <summary>
    /// The getter appends this renderer's options to the base settings, and the setter reads them
    /// back by the same names. Each name string must match exactly between the two, including
    /// "AggergationMode" as spelled.
    /// </summary>
    public override IList<TradingPlatform.BusinessLayer.SettingItem> Settings
    {
        get
        {
            IList<TradingPlatform.BusinessLayer.SettingItem> settings = base.Settings;

            TradingPlatform.BusinessLayer.SettingItemInteger levelsCount = new("NumberOfLevels", this.NumberOfLevels)
            {
                Text = "Number of levels",
                Minimum = 1,
                Maximum = 1000,
                Increment = 1,
                SortIndex = 30,
            };

            settings.Add(levelsCount);

            List<TradingPlatform.BusinessLayer.SelectItem> selection = [
                new TradingPlatform.BusinessLayer.SelectItem("Histogram", (int)ColoringScheme.Histogram),
                new TradingPlatform.BusinessLayer.SelectItem("Gradient", (int)ColoringScheme.Gradient)
            ];

            settings.Add(new TradingPlatform.BusinessLayer.SettingItemSelectorLocalized("ColoringScheme", selection.GetItemByValue((int)this.ColoringScheme), selection)
            { Text = "Coloring schema", SortIndex = 40 });

            List<TradingPlatform.BusinessLayer.SelectItem> selectionAggr = [
                new TradingPlatform.BusinessLayer.SelectItem("Auto", (int)AggregationMode.Auto),
                new TradingPlatform.BusinessLayer.SelectItem("Custom", (int)AggregationMode.Custom),
            ];

            TradingPlatform.BusinessLayer.SelectItem aggr = selectionAggr.First(m => (int)m.Value == (int)this.AggregationMode);
            // Makes the "Value" setting editable only while the aggregation mode selector is set
            // to Custom.
            TradingPlatform.BusinessLayer.SettingItemRelationEnability relationEnability = new("AggergationMode",
                new object[] { selectionAggr.First(m => (int)m.Value == (int)AggregationMode.Custom) });

            settings.Add(new TradingPlatform.BusinessLayer.SettingItemSelectorLocalized("AggergationMode", aggr, selectionAggr)
            { Text = "Aggregation mode", SortIndex = 10 });

            // The increment and decimal places of "Value" follow the symbol's minimum lot, with
            // 0.01 used when there is no symbol.
            double MinAggrV1 = symbol?.MinLot ?? 0.01;

            settings.Add(new TradingPlatform.BusinessLayer.SettingItemDouble("AggregationValue", AggregationValue)
            {
                Text = "Value",
                Minimum = 1,
                Increment = MinAggrV1,
                DecimalPlaces = CoreMath.GetValuePrecision((decimal)MinAggrV1),
                Relation = relationEnability,
                SortIndex = 20,
            });

            settings.Add(new TradingPlatform.BusinessLayer.SettingItemBoolean("ShowVolumeMarkers", ShowVolumeMarkers)
            {
                Text = "Show volume markers",
                SortIndex = 50,
            });

            settings.Add(new TradingPlatform.BusinessLayer.SettingItemPairColor("BidAskColors", new TradingPlatform.BusinessLayer.PairColor(BidColor, AskColor,
                loc._("Bids"), loc._("Asks")))
            {
                Text = loc._("Level 2"),
            });

            settings.Add(new TradingPlatform.BusinessLayer.SettingItemColor("LevelChangedColor", LevelChangedColor)
            {
                Text = loc._("Level changed color"),
                SortIndex = 60,
            });

            return settings;
        }
        // Applies the base settings first, then each option found by name. Options missing from
        // the incoming list keep their current values.
        set
        {
            base.Settings = value;

            if (value.GetItemByName("NumberOfLevels") is TradingPlatform.BusinessLayer.SettingItemInteger levelsCount)
            {
                this.NumberOfLevels = (int)levelsCount.Value;
            }

            if (value.GetItemByName("ColoringScheme") is TradingPlatform.BusinessLayer.SettingItemSelectorLocalized coloring)
            {
                this.ColoringScheme = (ColoringScheme)(int)((TradingPlatform.BusinessLayer.SelectItem)coloring.Value).Value;
            }

            // The stored value is cast straight to AggregationMode, relying on the select items
            // holding the enum's integer values as built in the getter.
            if (value.GetItemByName("AggergationMode") is TradingPlatform.BusinessLayer.SettingItemSelectorLocalized aggregationMode)
            {
                this.AggregationMode = (AggregationMode)((TradingPlatform.BusinessLayer.SelectItem)aggregationMode.Value).Value;
            }

            if (value.GetItemByName("AggregationValue") is TradingPlatform.BusinessLayer.SettingItemDouble aggregationValue)
            {
                this.AggregationValue = (double)aggregationValue.Value;
            }

            if (value.GetItemByName("ShowVolumeMarkers") is TradingPlatform.BusinessLayer.SettingItemBoolean showVM)
            {
                ShowVolumeMarkers = (bool)showVM.Value;
            }

            if (value.GetItemByName("BidAskColors") is TradingPlatform.BusinessLayer.SettingItemPairColor colors)
            {
                if (colors.Value is TradingPlatform.BusinessLayer.PairColor pc)
                {
                    BidColor = pc.Color1;
                    AskColor = pc.Color2;
                }
            }

            if (value.GetItemByName("LevelChangedColor") is TradingPlatform.BusinessLayer.SettingItemColor lcColor)
            {
                LevelChangedColor = (Color)lcColor.Value;
            }
        }
    }
}
