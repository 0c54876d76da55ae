/*
 * Snaps a screen point onto a nearby bar of the main price series. Convert rejects unusable
 * windows, renderers, drawing types, series and tick aggregation, finds the bar under the X
 * coordinate, and asks CalcDelta for the shortest shift onto that bar. Check applies the shift in
 * place only if it fits within DX by DY. If the nearest bar misses, the bars on either side are
 * tried, each under a condition on window.i1. A false result leaves the coordinates untouched.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Serialization;
using TradingPlatform.PresentationLayer.Tools.Chart;
using TradingPlatform.PresentationLayer.Utils;
using Color = System.Drawing.Color;
using Pen = System.Drawing.Pen;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ScreenPointsConverterSnap : IScreenPointsConverter
    {
        /// <summary>
        /// These are the largest shifts, in screen units on each axis separately, that Check will
        /// apply, so an 11-pixel move on either axis rejects the snap.
        /// </summary>
        public const int DX = 10;
        public const int DY = 10;

        public bool Convert(ChartWindow window, ref double screenX, ref double screenY)
        {
            if (window == null)
                return false;
            ChartMainPriceRenderer rendererMain = window.GetRenderer<ChartMainPriceRenderer>();
            if (rendererMain == null)
                return false;
            
            ChartDrawingType style = rendererMain.ChartDrawingType;
            // Dot and Forest charts are never snapped.
            if (style == ChartDrawingType.Dot || style == ChartDrawingType.Forest)
                return false;

            if (!(rendererMain.Series is ChartCashItemSeries series))
                return false;
            CashItem cashItem = series.CashItem;

            IPointsConverter pointsConverter = window.PointsConverter;

            // Tick-aggregated history is excluded from snapping.
            if (cashItem.historicalData.Aggregation is HistoryAggregationTick)
                return false;

            double x = pointsConverter.GetDataX(screenX);
            // The screen X becomes a data X and is truncated to long for the time lookup from the
            // start of the history.
            int idx = (int)cashItem.historicalData.GetIndexByTime((long)x, SeekOriginHistory.Begin);
            if (idx < 0 || idx >= cashItem.historicalData.Count)
                return false;

            // The nearest bar is tried first, and its accepted shift wins even if a neighbour
            // would be closer.
            CalcDelta(window, screenX, screenY, cashItem, pointsConverter, idx, out var resultDX, out var resultDY, series);
            if (Check(ref screenX, ref screenY, resultDX, resultDY))
                return true;

            // second nearest bar in case we are in stretched ticks mode
            if (idx + 1 < cashItem.historicalData.Count && idx < window.i1)
            {
                // The next bar is tried only while a later bar exists and idx is below window.i1.
                CalcDelta(window, screenX, screenY, cashItem, pointsConverter, idx + 1, out resultDX, out resultDY, series);
                if (Check(ref screenX, ref screenY, resultDX, resultDY))
                    return true;
            }
            // third nearest bar in case we are in stretched ticks mode
            if (idx > 0 && idx > window.i1 - Math.Ceiling(window.LastBarMinPosition) + 1)
            {
                // The previous bar is tried only when idx exceeds window.i1 -
                // ceil(window.LastBarMinPosition) + 1.
                CalcDelta(window, screenX, screenY, cashItem, pointsConverter, idx - 1, out resultDX, out resultDY, series);
                if (Check(ref screenX, ref screenY, resultDX, resultDY))
                    return true;
            }

            return false;
        }

        private static bool Check(ref double x, ref double y, double deltaX, double deltaY)
        {
            // Both axes must fit the tolerance, so a shift of (3, 11) fails and x and y stay
            // unchanged.
            if (Math.Abs(deltaX) <= DX && Math.Abs(deltaY) <= DY)
            {
                x += deltaX;
                y += deltaY;
                return true;
            }
            return false;
        }
        
        private void CalcDelta(ChartWindow window, double screenX, double screenY, CashItem cashItem, IPointsConverter pointsConverter, int idx, out double resultDX, out double resultDY, ChartCashItemSeries series = null)
        {
            var zoneTicksLeft = cashItem[idx].TicksLeft;
            var zoneTicksRight = cashItem[idx].TicksRight;
            // The bar's time span is mapped to left, centre and right pixel columns, each
            // truncated to int.
            var pixLeft = (int)pointsConverter.GetScreenX(zoneTicksLeft, null);
            var pixCenter = (int)pointsConverter.GetScreenX((zoneTicksLeft + zoneTicksRight) / 2, null);
            var pixRight = (int)pointsConverter.GetScreenX(zoneTicksRight, null);

            // Prices pass through the series' relative or log converter, chosen by its DataType,
            // and are used as absolute values when no series is given.
            var dataType =
                series != null
                    ? series.settings.DataType
                    : ChartCashItemSeriesDataType.Absolute;

            double pixHigh = 0, pixLow = 0, pixOpen = 0, pixClose = 0;
            switch (dataType)
            {
                case ChartCashItemSeriesDataType.Absolute:
                    pixHigh = pointsConverter.GetScreenY(cashItem[idx, PriceType.High]);
                    pixOpen = pointsConverter.GetScreenY(cashItem[idx, PriceType.Open]);
                    pixClose = pointsConverter.GetScreenY(cashItem[idx, PriceType.Close]);
                    pixLow = pointsConverter.GetScreenY(cashItem[idx, PriceType.Low]);
                    break;
                case ChartCashItemSeriesDataType.Relative:
                    pixHigh = pointsConverter.GetScreenY(series.settings.relativeDataConverter.Calculate(cashItem[idx, PriceType.High]));
                    pixOpen = pointsConverter.GetScreenY(series.settings.relativeDataConverter.Calculate(cashItem[idx, PriceType.Open]));
                    pixClose = pointsConverter.GetScreenY(series.settings.relativeDataConverter.Calculate(cashItem[idx, PriceType.Close]));
                    pixLow = pointsConverter.GetScreenY(series.settings.relativeDataConverter.Calculate(cashItem[idx, PriceType.Low]));
                    break;
                case ChartCashItemSeriesDataType.Log:
                    pixHigh = pointsConverter.GetScreenY(series.settings.logDataConverter.Calculate(cashItem[idx, PriceType.High]));
                    pixOpen = pointsConverter.GetScreenY(series.settings.logDataConverter.Calculate(cashItem[idx, PriceType.Open]));
                    pixClose = pointsConverter.GetScreenY(series.settings.logDataConverter.Calculate(cashItem[idx, PriceType.Close]));
                    pixLow = pointsConverter.GetScreenY(series.settings.logDataConverter.Calculate(cashItem[idx, PriceType.Low]));
                    break;
            }


            //подвижка до maxHigh або minLow
            var maxMinDeltaX = pixCenter - screenX;
            // The first candidate moves X to the bar centre and moves Y to whichever of low and
            // high is nearer.
            var maxMinDeltaY = Math.Abs(pixLow - screenY) < Math.Abs(pixHigh - screenY) ? pixLow - screenY : pixHigh - screenY;
            // Lengths are sums of absolute offsets, not Euclidean distances.
            var maxMinLen = Math.Abs(maxMinDeltaX) + Math.Abs(maxMinDeltaY);
            
            //подвижка до краю свічки в торцевій проекції
            var borderDeltaX = Math.Min(Math.Max(screenX, pixLeft), pixRight) - screenX;
            // The second candidate clamps X into the bar's pixel span and moves Y to the open. The
            // third reuses that X and moves Y to the close.
            var borderDeltaY = pixOpen - screenY;
            var borderLen = Math.Abs(borderDeltaX) + Math.Abs(borderDeltaY);

            //подвижка в строку большого ОХЛ
            var ohlDeltaX = borderDeltaX;
            var ohlDeltaY = pixClose - screenY;
            var ohlLen = Math.Abs(ohlDeltaX) + Math.Abs(ohlDeltaY);
            
            // The shortest candidate wins, and ties go to the earlier one. For centre 104, span
            // 100..108, point (110, 50), high 45, low 80, open 60 and close 52, the lengths are
            // 11, 12 and 4, so the close shift (-2, 2) is chosen.
            if (maxMinLen <= borderLen && maxMinLen <= ohlLen)
            {
                resultDX = maxMinDeltaX;
                resultDY = maxMinDeltaY;
            }
            else if (borderLen <= maxMinLen && borderLen <= ohlLen)
            {
                resultDX = borderDeltaX;
                resultDY = borderDeltaY;
            }
            else if (ohlLen <= maxMinLen && ohlLen <= borderLen)
            {
                resultDX = ohlDeltaX;
                resultDY = ohlDeltaY;
            }
            else
            {
                // This branch is reached only when a length is NaN, because every comparison then
                // fails, and it gives a zero shift.
                resultDX = 0;
                resultDY = 0;
            }
           
        }
    }
}
