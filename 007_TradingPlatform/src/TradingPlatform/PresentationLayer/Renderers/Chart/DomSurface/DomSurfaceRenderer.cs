// ReSharper disable UnusedVariable
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    /// <summary>
    /// Renders the DOM surface heatmap onto the chart window.
    /// </summary>
    public class DomSurfaceRenderer : ChartBaseRenderer, TradingPlatform.BusinessLayer.ICurrentSymbol
    {
        private Symbol currentSymbol;
        public TradingPlatform.BusinessLayer.Symbol CurrentSymbol
        {
            get => currentSymbol;
            set
            {
                currentSymbol = value;
                // Dropping the pooled items and releasing their array keeps no draw items from the
                // previous symbol; the next Draw grows the pool again from empty.
                historicalDomChartItemPool.Clear(true);
            }
        }

        private DomSurfaceSettings orderFlowRendererSettings;
        public DomSurfaceSettings OrderFlowRendererSettings
        {
            get => orderFlowRendererSettings;
            set => orderFlowRendererSettings = value;
        }

        /// <summary>
        /// Set by Draw to the size of the band under the cursor, or to 0 when the cursor is over no
        /// band.
        /// </summary>
        private double hoveredSize;
        public double HoveredSize
        {
            get => hoveredSize;
            private set => hoveredSize = value;
        }

        private readonly Chart chart;
        /// <summary>
        /// Reused across frames: Draw resets its count each frame, and ColorProcessing takes one
        /// item from it for every band it starts.
        /// </summary>
        private readonly ItemsPool historicalDomChartItemPool = new ItemsPool();
        private Pen hoverPen;
        private Pen centerPen;
        private Pen ghostPen;
        /// <summary>
        /// The settings captured when the color contexts were last built; Draw compares them with
        /// the current settings so brushes and pens are rebuilt only after a change.
        /// </summary>
        private Color oldHeatmapColor1;
        private Color oldHeatmapColor2;
        private Color oldHeatmapColor3;
        private Color oldHeatmapColor4;
        private Color oldHeatmapColor5;
        private int oldDomLevelsContrast;
        private int oldHeatmapColorSet1;
        private int oldHeatmapColorSet2;
        private int oldHeatmapColorSet3;
        private int oldHeatmapColorSet4;
        private Color oldMonochromeRendererColor;
        private Color oldBichromeBuyColor;
        private Color oldBichromeSellColor;
        /// <summary>
        /// Heatmap palette whose length is the sum of the four color-set counts; ColorProcessing
        /// indexes it by a size normalized between the minimum and maximum volume.
        /// </summary>
        private SolidBrush[] heatmapBrushes;
        private Pen[] heatmapPens;
        /// <summary>
        /// The bichrome buy and sell contexts and the monochrome context each hold 256 brushes and
        /// pens, one per alpha value, so a computed alpha picks its brush directly.
        /// </summary>
        private ColoringContext bichromeColoringContext;
        private ColoringContext bichromeSellColoringContext;
        private ColoringContext monochromeColoringContext;

        /// <summary>
        /// Lookup tables indexed by alpha 0..255: entry i has the base color with alpha i.
        /// </summary>
        private sealed class ColoringContext
        {
            public SolidBrush[] BrushesByAlpha => brushesByAlpha;
            public Pen[] PensByAlpha => pensByAlpha;

            private readonly SolidBrush[] brushesByAlpha = new SolidBrush[256];
            private readonly Pen[] pensByAlpha = new Pen[256];
        }

        /// <summary>
        /// One horizontal band of constant size at one price, spanning LeftX to RightX at YCoord;
        /// ColorProcessing moves LeftX left while the size stays the same from column to column.
        /// </summary>
        private sealed class ActualItemToDraw
        {
            public double Price { get; set; }
            public double Size { get; set; }
            public SolidBrush Brush { get; set; }
            public Pen Pen { get; set; }
            public int RightX { get; set; } = -1;
            public int LeftX { get; set; } = -1;
            public int YCoord { get; set; }
        }

        /// <summary>
        /// Hands out ActualItemToDraw instances without allocating a new one for each band, under a
        /// lock. Items are not reset, so the caller must overwrite every field it reads.
        /// </summary>
        private sealed class ItemsPool
        {
            /// <summary>
            /// The number of items added each time the pool runs out.
            /// </summary>
            private const int BUFFER_INCREMENT = 1000;

            public ActualItemToDraw GetNew()
            {
                lock (lockObj)
                {
                    // clearCount is the number of items handed out since the last Clear, so it is
                    // also the index of the next free item.
                    if (clearCount < pool.Length)
                        return pool[clearCount++];

                    // When the pool is exhausted it grows by 1000 fresh items. The old items keep
                    // their positions, so those already handed out stay valid.
                    increaseCapacity(BUFFER_INCREMENT);
                    return pool[clearCount++];
                }
            }

            /// <summary>
            /// Clear only rewinds the counter, so earlier items are reused on the next frame; with
            /// reduceMemory the array itself is dropped too.
            /// </summary>
            public void Clear(bool reduceMemory = false)
            {
                lock (lockObj)
                {
                    clearCount = 0;
                    if (reduceMemory)
                        pool = Array.Empty<ActualItemToDraw>();
                }
            }

            /// <summary>
            /// Copies the existing items into a larger array and fills only the new tail with fresh
            /// instances.
            /// </summary>
            private void increaseCapacity(int extraCapacity)
            {
                var newItems = new ActualItemToDraw[pool.Length + extraCapacity];
                pool.CopyTo(newItems, 0);

                for (int i = pool.Length; i < newItems.Length; i++)
                    newItems[i] = new ActualItemToDraw();

                pool = newItems;
            }

            private readonly object lockObj = new object();
            private ActualItemToDraw[] pool = Array.Empty<ActualItemToDraw>();
            private int clearCount = 0;
        }

        /// <summary>
        /// Parameters for one color processing pass.
        /// </summary>
        private record ColorProcessingParams
        {
            /// <summary>
            /// Draw fills one instance for the bids and derives the asks instance with a `with`
            /// copy. The copy shares the same dictionary, array and finished list, so both sides
            /// update the same band state.
            /// </summary>
            public ChartWindow Window { get; init; }
            public DomSurfaceHistoryItemBidAskItem[] Level2Items { get; init; }
            public bool IsBid { get; init; }
            public double MaxVolume { get; init; }
            public double MinVolume { get; init; }
            public TradesOrderFlowLevel2ColoringMode ColoringMode { get; init; }
            public double MinFloatY { get; init; }
            public double MaxFloatY { get; init; }
            public Dictionary<double, ActualItemToDraw> ActiveItems { get; init; }
            public int CurX { get; init; }
            public int ScX { get; init; }
            public List<ActualItemToDraw> FinishedItems { get; init; }
            public int HalfItemHeightPx { get; init; }
            public int WindowClientRectangleBottom { get; init; }
            public ActualItemToDraw[] ActiveItemsArray { get; init; }
            public double CurrentSymbolTickSize { get; init; }
            /// <summary>
            /// True only for the rightmost non-gap column when ExtendPriceLevels is on; its bands
            /// are then stretched to the window's right border.
            /// </summary>
            public bool FirstItem { get; init; }
            public int WindowRightBorderX { get; init; }
        }

        /// <summary>
        /// UseInAutoScale is enabled. ThemeChanged(true) creates the hover, center and ghost pens
        /// before the first Draw.
        /// </summary>
        public DomSurfaceRenderer(Chart chart)
        {
            UseInAutoScale = true;
            this.chart = chart;
            ThemeChanged(true);
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            // Nothing is drawn without a symbol, settings, drawing parameters carrying a chart,
            // and ShowDomLevels turned on.
            if (CurrentSymbol == null || OrderFlowRendererSettings == null)
                return;

            if (!(advParams is ChartRendererDrawingAdvancedParams drawingParams) || drawingParams.EvnorixChart == null)
                return;

            if (!OrderFlowRendererSettings.ShowDomLevels)
                return;

            // Rebuild color contexts when settings change
            if (heatmapBrushes == null
                || oldHeatmapColor1 != OrderFlowRendererSettings.HeatmapColor1
                || oldHeatmapColor2 != OrderFlowRendererSettings.HeatmapColor2
                || oldHeatmapColor3 != OrderFlowRendererSettings.HeatmapColor3
                || oldHeatmapColor4 != OrderFlowRendererSettings.HeatmapColor4
                || oldHeatmapColor5 != OrderFlowRendererSettings.HeatmapColor5
                || oldDomLevelsContrast != OrderFlowRendererSettings.DomLevelsContrast
                || oldHeatmapColorSet1 != OrderFlowRendererSettings.HeatmapColorSet1
                || oldHeatmapColorSet2 != OrderFlowRendererSettings.HeatmapColorSet2
                || oldHeatmapColorSet3 != OrderFlowRendererSettings.HeatmapColorSet3
                || oldHeatmapColorSet4 != OrderFlowRendererSettings.HeatmapColorSet4)
            {
                createHeatmapColoringContext();
            }

            // The monochrome and bichrome tables depend only on their own colors, so each is
            // rebuilt separately from the heatmap palette.
            if (monochromeColoringContext == null || oldMonochromeRendererColor != OrderFlowRendererSettings.MonochromeColor.Color)
            {
                createMonochromeColoringContext();
            }

            if (bichromeColoringContext == null
                || oldBichromeBuyColor != OrderFlowRendererSettings.BichromeBuyColor.Color
                || oldBichromeSellColor != OrderFlowRendererSettings.BichromeSellColor.Color)
            {
                createBichromeColoringContext();
            }

            // The clip is narrowed to the window below and restored in finally, even if drawing
            // throws.
            var oldClip = gr.ClipBounds;
            try
            {
                var cashItemScreenData = drawingParams.EvnorixChart.MainCashItemSeries.ChartScreenData;
                var clientRect = window.ClientRectangle;
                gr.SetClip(clientRect);

                // Columns are scX pixels wide. currentX starts at the left edge of the rightmost
                // column, e.g. right = 800 and scX = 8 give 792, and moves left by scX for each
                // screen item.
                int scX = (int)window.XScale;
                int currentX = clientRect.Right - scX;
                ChartMainPriceRenderer.ProcessBarWidth(window, out _, out _, false);
                double currentSymbolTickSize = chart.Model.CurrentSymbolTickSize;
                // Band height is one tick in pixels, at least 1. For example, tick 0.25 at 40 px
                // per price unit gives 10 px, so half is 5; the half height later centers each
                // band on its price.
                int itemHeightPixels = (int)(currentSymbolTickSize * window.YScale);
                itemHeightPixels = Math.Max(1, itemHeightPixels);
                int halfItemHeightPx = (int)(itemHeightPixels / 2.0);
                var coloringMode = OrderFlowRendererSettings.Level2ColoringMode;

                // Determine visible price range
                double minFloatY = CurrentSymbol.RoundPriceToTickSize(window.FminFloatY, currentSymbolTickSize) - currentSymbolTickSize;
                // Together with the line above, the rounded visible range is widened by one tick
                // on both sides, so levels straddling the top or bottom edge are included.
                double maxFloatY = CurrentSymbol.RoundPriceToTickSize(window.FmaxFloatY, currentSymbolTickSize) + currentSymbolTickSize;
                int windowRightBorderX = clientRect.Right;

                // Index 0 holds the smallest and index 1 the largest size among in-range levels.
                // If no level qualifies, they stay double.MaxValue and double.MinValue.
                var maxMinVolume = getMinMaxVolume((List<ChartCashItemSeriesCacheScreenData>)cashItemScreenData, minFloatY, maxFloatY);
                // Custom mode replaces both bounds with fixed sizes from the settings.
                if (OrderFlowRendererSettings.Level2SizeMode == Level2OrderFlowSizeMode.Custom)
                {
                    maxMinVolume[0] = OrderFlowRendererSettings.CustomLevel2MinSize;
                    maxMinVolume[1] = OrderFlowRendererSettings.CustomLevel2MaxSize;
                }
                else if (OrderFlowRendererSettings.Level2SizeMode == Level2OrderFlowSizeMode.Normalized)
                {
                    // Normalized mode scales both bounds from the observed maximum. For example,
                    // max 500 with upper cutoff 80 and lower cutoff 10 gives max 400 and min 50.
                    double oldMaxVolume = maxMinVolume[1];
                    maxMinVolume[1] = oldMaxVolume * (OrderFlowRendererSettings.NormalizedLevel2UpperCutOff / 100.0);
                    maxMinVolume[0] = oldMaxVolume * (OrderFlowRendererSettings.Level2LowerCutOff / 100.0);
                }

                // Rewinds the pool so this frame reuses last frame's items; none of them are still
                // referenced after the previous Draw.
                historicalDomChartItemPool.Clear();

                var finishedItems = new List<ActualItemToDraw>();

                var activeItems = new Dictionary<double, ActualItemToDraw>();
                // The number of tick rows in the padded range, plus slack. For example,
                // 99.75..101.25 with tick 0.25 gives 6 + 2 = 8 slots. Below 10000 rows a flat
                // array indexed by tick offset is used; otherwise a dictionary keyed by price
                // takes its place.
                int maxArraySize = (int)((maxFloatY - minFloatY) / currentSymbolTickSize) + 2;
                ActualItemToDraw[] activeItemsArray = null;
                if (maxArraySize < 10000)
                {
                    activeItemsArray = new ActualItemToDraw[maxArraySize];
                }

                // Stays true until the first column with data is processed, so gap columns at the
                // right edge do not consume it.
                var firstItem = OrderFlowRendererSettings.ExtendPriceLevels;
                int lastExtensionStartPos = -1;

                // Iterate from the rightmost item (index Count-1) to the leftmost (index 0)
                for (int i = cashItemScreenData.Count - 1; i >= 0; i--)
                {
                    // Columns are walked from right to left. The active collection holds the band
                    // currently open at each price, and finishedItems collects closed bands for
                    // drawing.
                    var cashItem = cashItemScreenData[i];
                    // Gaps and non-DOM items still take up a column's width, so only the x
                    // position advances.
                    if (!(cashItem.HistoryItem is DomSurfaceHistoryItem histItem) || histItem.Gap)
                    {
                        currentX -= scX;
                        continue;
                    }

                    var cp = new ColorProcessingParams
                    {
                        Window = window,
                        Level2Items = histItem.Bids,
                        IsBid = true,
                        MaxVolume = maxMinVolume[1],
                        MinVolume = maxMinVolume[0],
                        ColoringMode = coloringMode,
                        MinFloatY = minFloatY,
                        MaxFloatY = maxFloatY,
                        ActiveItems = activeItems,
                        CurX = currentX,
                        ScX = scX,
                        FinishedItems = finishedItems,
                        HalfItemHeightPx = halfItemHeightPx,
                        WindowClientRectangleBottom = clientRect.Bottom,
                        ActiveItemsArray = activeItemsArray,
                        CurrentSymbolTickSize = currentSymbolTickSize,
                        FirstItem = firstItem,
                        WindowRightBorderX = windowRightBorderX
                    };

                    if (histItem.Bids != null)
                    {
                        ColorProcessing(cp);
                    }
                    if (histItem.Asks != null)
                    {
                        // Asks get the same parameters with their own levels; IsBid switches the
                        // early-exit direction and the bichrome color.
                        var askHistItem = cp with
                        {
                            Level2Items = histItem.Asks,
                            IsBid = false
                        };
                        ColorProcessing(askHistItem);
                    }

                    // Any active band whose LeftX was not moved to this column had no level at the
                    // same size here, so it ends at the previous column and is closed.
                    if (activeItemsArray == null)
                    {
                        int oldFinishedCount = finishedItems.Count;
                        foreach (var keyValuePair in activeItems)
                        {
                            if (keyValuePair.Value.LeftX != currentX)
                                finishedItems.Add(keyValuePair.Value);
                        }
                        // Removal happens in a second pass over the newly added entries because
                        // the dictionary cannot be changed while it is being enumerated.
                        for (int i2 = oldFinishedCount; i2 < finishedItems.Count; i2++)
                            activeItems.Remove(finishedItems[i2].Price);
                    }
                    else
                    {
                        for (int j = 0; j < activeItemsArray.Length; j++)
                        {
                            if (activeItemsArray[j] != null && activeItemsArray[j].LeftX != currentX)
                            {
                                finishedItems.Add(activeItemsArray[j]);
                                activeItemsArray[j] = null;
                            }
                        }
                    }

                    // Records the right edge of the first data column; a vertical marker is drawn
                    // there after the bands.
                    if (firstItem && OrderFlowRendererSettings.ExtendPriceLevels)
                    {
                        lastExtensionStartPos = currentX + scX;
                    }

                    firstItem = false;
                    currentX -= scX;
                }

                // Bands still open after the leftmost column are closed as they stand.
                if (activeItemsArray == null)
                    finishedItems.AddRange(activeItems.Select(item => item.Value));
                else
                    finishedItems.AddRange(activeItemsArray.Where(item => item != null));

                // Draw rectangles
                Rectangle? hoverRect = null;
                double hoveredValue = 0;

                foreach (var item in finishedItems)
                {
                    // Bands under 3 px tall are drawn as a single line at YCoord with the matching
                    // pen instead of a filled rectangle.
                    if (itemHeightPixels < 3)
                    {
                        gr.DrawLine(item.Pen, item.LeftX, item.YCoord, item.RightX, item.YCoord);
                    }
                    else
                    {
                        var rec = new Rectangle(item.LeftX, item.YCoord, item.RightX - item.LeftX, itemHeightPixels);
                        gr.FillRectangle(item.Brush, rec);
                    }

                    // The cursor test includes the edges. When bands overlap, the last match in
                    // draw order wins the hover.
                    if (drawingParams.CursorPosition.X >= item.LeftX
                        && drawingParams.CursorPosition.X <= item.LeftX + (item.RightX - item.LeftX)
                        && drawingParams.CursorPosition.Y >= item.YCoord
                        && drawingParams.CursorPosition.Y <= item.YCoord + itemHeightPixels)
                    {
                        hoverRect = new Rectangle(item.LeftX, item.YCoord, item.RightX - item.LeftX, itemHeightPixels);
                        hoveredValue = item.Size;
                    }
                }

                // The dashed outline is drawn only when the crosshair's bar highlight is on;
                // HoveredSize is updated in either case.
                if (hoverRect != null)
                {
                    if (chart.crossHairRenderer.IsBarHighlight)
                    {
                        gr.DrawRectangle(hoverPen, hoverRect.Value);
                    }
                    HoveredSize = hoveredValue;
                }
                else
                {
                    HoveredSize = 0;
                }

                // The marker is drawn only when the extension start lies strictly inside the
                // window, as a thick ghost line with a dashed center line on top.
                if (lastExtensionStartPos > 0 && lastExtensionStartPos < clientRect.Right)
                {
                    gr.DrawLine(ghostPen, lastExtensionStartPos, clientRect.Top, lastExtensionStartPos, clientRect.Bottom);
                    gr.DrawLine(centerPen, lastExtensionStartPos, clientRect.Top, lastExtensionStartPos, clientRect.Bottom);
                }
            }
            catch
            {
                // swallow minor rendering errors
            }
            finally
            {
                // Restores the clip saved before drawing, whether drawing finished or threw.
                gr.SetClip(oldClip);
            }
        }

        /// <summary>
        /// Scans the same levels and the same price window as ColorProcessing, with the same early
        /// exits, so the bounds match the bands actually drawn.
        /// </summary>
        private static double[] getMinMaxVolume(List<ChartCashItemSeriesCacheScreenData> cashItemScreenData, double minY, double maxY)
        {
            double[] result = new double[2];
            result[0] = double.MaxValue;
            result[1] = double.MinValue;

            for (int i = cashItemScreenData.Count - 1; i >= 0; i--)
            {
                var cashItem = cashItemScreenData[i];
                if (!(cashItem.HistoryItem is DomSurfaceHistoryItem histItem) || histItem.Gap)
                    continue;

                if (histItem.Bids != null)
                {
                    foreach (var lvl in histItem.Bids)
                    {
                        // The break relies on bids being listed from the highest price down, so
                        // once one falls below the range, all later ones do too; levels above the
                        // range are skipped.
                        if (lvl.Price < minY) break;
                        if (lvl.Price > maxY) continue;
                        if (lvl.Size < result[0]) result[0] = lvl.Size;
                        if (lvl.Size > result[1]) result[1] = lvl.Size;
                    }
                }
                if (histItem.Asks != null)
                {
                    foreach (var lvl in histItem.Asks)
                    {
                        // The asks mirror the bids: they are listed from the lowest price up, so a
                        // price above the range ends the scan.
                        if (lvl.Price > maxY) break;
                        if (lvl.Price < minY) continue;
                        if (lvl.Size < result[0]) result[0] = lvl.Size;
                        if (lvl.Size > result[1]) result[1] = lvl.Size;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Extends, opens or replaces the band at each in-range price of one side of one column,
        /// and assigns each new band its brush and pen from the active coloring mode.
        /// </summary>
        private void ColorProcessing(ColorProcessingParams p)
        {
            var contrast = Math.Max(OrderFlowRendererSettings.DomLevelsContrast, 1);
            // A contrast below 1 is treated as 1. Sizes up to (100 - contrast)% of the maximum are
            // dimmed further below; e.g. contrast 20 dims anything at or below 80% of the maximum.
            var contrastRation = (100 - contrast) / 100.0;

            foreach (var level2Item in p.Level2Items)
            {
                double price = level2Item.Price;
                double size = level2Item.Size;

                if (p.IsBid)
                {
                    if (price < p.MinFloatY) break;
                    if (price > p.MaxFloatY) continue;
                }
                else
                {
                    if (price > p.MaxFloatY) break;
                    if (price < p.MinFloatY) continue;
                }

                // The row slot counts ticks down from the top of the padded range. For example,
                // with max 101.25 and tick 0.25, price 101.25 maps to 0 and 99.75 to 6.
                int index = (int)Math.Round((p.MaxFloatY - price) / p.CurrentSymbolTickSize);
                ActualItemToDraw activeItem = p.ActiveItemsArray != null
                    ? p.ActiveItemsArray[index]
                    : p.ActiveItems.TryGetValue(price, out var existing) ? existing : null;

                // The tolerance is double.Epsilon, so only sizes that are exactly equal continue
                // the band. The band then simply widens leftward to this column.
                if (activeItem != null && Math.Abs(activeItem.Size - size) < double.Epsilon)
                {
                    activeItem.LeftX = p.CurX;
                    continue;
                }

                // Every field of the reused item is overwritten below, so stale values from
                // earlier frames never leak through.
                var newItem = historicalDomChartItemPool.GetNew();
                newItem.Price = price;
                newItem.Size = size;
                newItem.RightX = p.CurX + p.ScX;
                newItem.LeftX = p.CurX;

                // In the rightmost data column, bands stretch to the window edge instead of
                // stopping one column width to the right.
                if (p.FirstItem && p.CurX < p.WindowRightBorderX)
                    newItem.RightX = p.WindowRightBorderX;

                if (p.ActiveItemsArray != null)
                {
                    p.ActiveItemsArray[index] = newItem;
                }
                else
                {
                    p.ActiveItems[price] = newItem;
                }

                // A size change at an existing price closes the old band and starts a new one at
                // the same row, reusing its Y instead of converting the price again.
                if (activeItem != null)
                {
                    newItem.YCoord = activeItem.YCoord;
                    p.FinishedItems.Add(activeItem);
                }
                else
                {
                    // The price is converted to a screen Y and shifted up by half the band height,
                    // so the band is centered on the price line.
                    newItem.YCoord = (int)p.Window.PointsConverter.GetScreenYFast(price, p.WindowClientRectangleBottom) - p.HalfItemHeightPx;
                }

                var sizePercent = size / p.MaxVolume;

                // Alpha scales linearly from 1 at MinVolume to 255 at MaxVolume, clamped to that
                // range. For example, min 10, max 110 and size 60 give 1 + 254*50/100 = 128. When
                // min equals max, alpha stays 255.
                int fillAlpha = 255;
                if (p.MinVolume != p.MaxVolume)
                {
                    fillAlpha = (int)(1.0 + 254.0 * (size - p.MinVolume) / (p.MaxVolume - p.MinVolume));
                    fillAlpha = Math.Clamp(fillAlpha, 1, 255);
                }

                if (contrast >= 0 && sizePercent <= contrastRation)
                {
                    // The divisor runs from 6 at size 0 down to 2 at the threshold. Continuing the
                    // example with contrast 20: sizePercent 60/110 ≈ 0.545 gives ratio ≈ 2.73,
                    // divisor ≈ 3.27 and alpha 128/3.27 ≈ 39.
                    var ratio = sizePercent / contrastRation * 4;
                    ratio = 5 - ratio + 1;
                    fillAlpha = (int)(fillAlpha / ratio);
                    fillAlpha = Math.Max(1, fillAlpha);
                }

                SolidBrush brush;
                Pen pen;
                // Bichrome picks the buy or sell table by side, and monochrome uses a single
                // table. Both are indexed by the alpha computed above, which always lies within
                // 1..255.
                if (p.ColoringMode == TradesOrderFlowLevel2ColoringMode.Bichrome)
                {
                    brush = p.IsBid
                        ? bichromeColoringContext.BrushesByAlpha[fillAlpha]
                        : bichromeSellColoringContext.BrushesByAlpha[fillAlpha];
                    pen = p.IsBid
                        ? bichromeColoringContext.PensByAlpha[fillAlpha]
                        : bichromeSellColoringContext.PensByAlpha[fillAlpha];
                }
                else if (p.ColoringMode == TradesOrderFlowLevel2ColoringMode.Monochrome)
                {
                    brush = monochromeColoringContext.BrushesByAlpha[fillAlpha];
                    pen = monochromeColoringContext.PensByAlpha[fillAlpha];
                }
                else
                {
                    // Heatmap mode ignores the alpha above and picks a palette entry by normalized
                    // size, clamped to 0..1. For example, a 40-entry palette with size 60 in
                    // 10..110 gives 0.5*39 = 19.
                    int colorIndex = (int)(Math.Max(0, Math.Min(1, (size - p.MinVolume) / (p.MaxVolume - p.MinVolume))) * (heatmapBrushes.Length - 1));
                    brush = heatmapBrushes[colorIndex];
                    pen = heatmapPens[colorIndex];
                }

                newItem.Brush = brush;
                newItem.Pen = pen;
            }
        }

        /// <summary>
        /// Builds the palette as four gradient segments between the five configured colors, segment
        /// k having HeatmapColorSet(k+1) entries, and records the settings it was built from.
        /// </summary>
        private void createHeatmapColoringContext()
        {
            int[][] rgba =
            {
                new int[] { OrderFlowRendererSettings.HeatmapColor1.A, OrderFlowRendererSettings.HeatmapColor1.R, OrderFlowRendererSettings.HeatmapColor1.G, OrderFlowRendererSettings.HeatmapColor1.B },
                new int[] { OrderFlowRendererSettings.HeatmapColor2.A, OrderFlowRendererSettings.HeatmapColor2.R, OrderFlowRendererSettings.HeatmapColor2.G, OrderFlowRendererSettings.HeatmapColor2.B },
                new int[] { OrderFlowRendererSettings.HeatmapColor3.A, OrderFlowRendererSettings.HeatmapColor3.R, OrderFlowRendererSettings.HeatmapColor3.G, OrderFlowRendererSettings.HeatmapColor3.B },
                new int[] { OrderFlowRendererSettings.HeatmapColor4.A, OrderFlowRendererSettings.HeatmapColor4.R, OrderFlowRendererSettings.HeatmapColor4.G, OrderFlowRendererSettings.HeatmapColor4.B },
                new int[] { OrderFlowRendererSettings.HeatmapColor5.A, OrderFlowRendererSettings.HeatmapColor5.R, OrderFlowRendererSettings.HeatmapColor5.G, OrderFlowRendererSettings.HeatmapColor5.B }
            };

            oldHeatmapColor1 = OrderFlowRendererSettings.HeatmapColor1;
            oldHeatmapColor2 = OrderFlowRendererSettings.HeatmapColor2;
            oldHeatmapColor3 = OrderFlowRendererSettings.HeatmapColor3;
            oldHeatmapColor4 = OrderFlowRendererSettings.HeatmapColor4;
            oldHeatmapColor5 = OrderFlowRendererSettings.HeatmapColor5;
            // The stored contrast is clamped to at least 1, the same as the value used below and
            // in ColorProcessing.
            oldDomLevelsContrast = Math.Max(OrderFlowRendererSettings.DomLevelsContrast, 1);

            // The palette length is the total of the four segment counts, and each loop below
            // fills its segment in order using the shared idx.
            int oldTotal = OrderFlowRendererSettings.HeatmapColorSet1
                         + OrderFlowRendererSettings.HeatmapColorSet2
                         + OrderFlowRendererSettings.HeatmapColorSet3
                         + OrderFlowRendererSettings.HeatmapColorSet4;

            var newBrushes = new SolidBrush[oldTotal];
            var newPens = new Pen[oldTotal];

            // The contrast is converted to a 0..255 alpha offset for the gradient, capped at 180.
            // For example, contrast 20 gives round(51.0) = 51, and 80 gives 204, which becomes
            // 180.
            int alphaOffset = (int)(Math.Round(Math.Max(OrderFlowRendererSettings.DomLevelsContrast, 1) / 100.0 * 255.0));
            if (alphaOffset > 180) alphaOffset = 180;

            int idx = 0;
            for (int i = 0; i < OrderFlowRendererSettings.HeatmapColorSet1; i++)
            {
                var br = ChartUtils.GetGradientColor(rgba[0], rgba[1], i, alphaOffset);
                newBrushes[idx] = br;
                newPens[idx] = new Pen(br.Color);
                idx++;
            }
            for (int i = 0; i < OrderFlowRendererSettings.HeatmapColorSet2; i++)
            {
                var br = ChartUtils.GetGradientColor(rgba[1], rgba[2], i, alphaOffset);
                newBrushes[idx] = br;
                newPens[idx] = new Pen(br.Color);
                idx++;
            }
            for (int i = 0; i < OrderFlowRendererSettings.HeatmapColorSet3; i++)
            {
                var br = ChartUtils.GetGradientColor(rgba[2], rgba[3], i, alphaOffset);
                newBrushes[idx] = br;
                newPens[idx] = new Pen(br.Color);
                idx++;
            }
            for (int i = 0; i < OrderFlowRendererSettings.HeatmapColorSet4; i++)
            {
                var br = ChartUtils.GetGradientColor(rgba[3], rgba[4], i, alphaOffset);
                newBrushes[idx] = br;
                newPens[idx] = new Pen(br.Color);
                idx++;
            }

            heatmapBrushes = newBrushes;
            heatmapPens = newPens;
        }

        /// <summary>
        /// Fills all 256 alpha slots with the monochrome color at that alpha, then records the
        /// color so Draw can detect a change.
        /// </summary>
        private void createMonochromeColoringContext()
        {
            var monoContext = new ColoringContext();
            for (int i = 0; i < 256; i++)
            {
                var br = new SolidBrush(Color.FromArgb(i, OrderFlowRendererSettings.MonochromeColor.Color));
                monoContext.BrushesByAlpha[i] = br;
                monoContext.PensByAlpha[i] = new Pen(br);
            }

            oldMonochromeRendererColor = OrderFlowRendererSettings.MonochromeColor.Color;
            monochromeColoringContext = monoContext;
        }

        /// <summary>
        /// Builds separate 256-entry alpha tables for the buy (bid) and sell (ask) colors in one
        /// pass.
        /// </summary>
        private void createBichromeColoringContext()
        {
            var bicBuy = new ColoringContext();
            var bicSell = new ColoringContext();
            for (int i = 0; i < 256; i++)
            {
                var brBuy = new SolidBrush(Color.FromArgb(i, OrderFlowRendererSettings.BichromeBuyColor.Color));
                bicBuy.BrushesByAlpha[i] = brBuy;
                bicBuy.PensByAlpha[i] = new Pen(brBuy);

                var brSell = new SolidBrush(Color.FromArgb(i, OrderFlowRendererSettings.BichromeSellColor.Color));
                bicSell.BrushesByAlpha[i] = brSell;
                bicSell.PensByAlpha[i] = new Pen(brSell);
            }

            oldBichromeBuyColor = OrderFlowRendererSettings.BichromeBuyColor.Color;
            oldBichromeSellColor = OrderFlowRendererSettings.BichromeSellColor.Color;
            bichromeColoringContext = bicBuy;
            bichromeSellColoringContext = bicSell;
        }

        /// <summary>
        /// Recreates the three overlay pens from the selected theme's colors; the constructor calls
        /// this too, so the pens exist before any Draw.
        /// </summary>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);

            hoverPen = new Pen(Application.Instance.Themes.SelectedTheme.WarningColor)
            {
                Width = 1,
                DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
            };

            centerPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentTextColor)
            {
                DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
            };

            // The wide solid ghost line sits beneath the dashed center pen to form the extension
            // marker.
            ghostPen = new Pen(Application.Instance.Themes.SelectedTheme.SecondaryBackColor)
            {
                DashStyle = System.Drawing.Drawing2D.DashStyle.Solid,
                Width = 3
            };
        }
    }
}
