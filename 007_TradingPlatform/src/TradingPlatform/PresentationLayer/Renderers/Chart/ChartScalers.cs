using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Auto-scaler over every point of a series, ignoring the visible range; column 0 is skipped as
    /// the X value.
    /// </summary>
    public class ChartScalerY : IChartScaler, IDisposable
    {
        private ISeries serie;

        public ChartScalerY(ISeries serie)
        {
            this.serie = serie;
        }

        /// <summary>
        /// On false, min and max are left at MaxValue and MinValue.
        /// </summary>
        public bool FindMinMax(out double min, out double max, ChartWindow window)
        {
            min = double.MaxValue;
            max = double.MinValue;

            if (serie == null || serie.Count == 0 || serie.Length == 0)
                return false;

            for (int i = 0; i < serie.Count; i++)
            	for (int j = 1; j < serie.Length; j++)
            	{
					double value = serie.GetValue(i, j);
					min = System.Math.Min(min, value);
					max = System.Math.Max(max, value);
            	}

            return true;
        }

        public void Dispose()
        {
            serie = null;
        }
    }

    /// <summary>
    /// Auto-scaler for lines limited to the visible X range, including the Y where a segment
    /// crosses the left or right window edge, so lines leaving the view still fit.
    /// </summary>
    public class ChartMultilineScaler : IChartScaler, IDisposable
    {
        private System.Collections.Generic.List<ChartBaseSeries> series;

        public ChartMultilineScaler(System.Collections.Generic.List<ChartBaseSeries> series)
        {
            this.series = series;
        }

        public bool FindMinMax(out double min, out double max, ChartWindow window)
        {
            min = double.MaxValue;
            max = double.MinValue;

            double fromIndex = window.PointsConverter.GetDataX(window.ClientRectangle.X);
            double toIndex = window.PointsConverter.GetDataX(window.ClientRectangle.Right);

            foreach (ChartBaseSeries serie in series)
            {
                if (serie.Count == 0)
                    continue;

                bool wasInside = true;
                for (int i = 0; i < serie.Count; i++)
                {
                    if (!window.IsContainX(serie, i))
                    {
                        // The previous point was visible and this one is not, so the line crosses
                        // the right edge.
                        if (wasInside && i > 0)
                            CatchCrossPointForScaller(serie, i, toIndex, ref min, ref max);
                        else if (!wasInside && i > 0
                            && serie.GetValue(i, 0) > toIndex && serie.GetValue(i - 1, 0) < fromIndex)
                        {
                            CatchCrossPointForScaller(serie, i, fromIndex, ref min, ref max);
                            CatchCrossPointForScaller(serie, i, toIndex, ref min, ref max);
                        }

                        wasInside = false;
                        continue;
                    }
                    else
                    {
                        for (int j = 1; j < serie.Length; j++)
                        {
                            double value = serie.GetValue(i, j);
                            min = System.Math.Min(min, value);
                            max = System.Math.Max(max, value);

                            if (!wasInside && i > 0)
                                CatchCrossPointForScaller(serie, i, fromIndex, ref min, ref max);
                        }
                    }

                    wasInside = true;
                }
            }

            return min <= max;
        }

        /// <summary>
        /// Linear interpolation of Y at newPointX on the segment from the previous point to this
        /// one; equal X values at both ends divide by zero.
        /// </summary>
        private void CatchCrossPointForScaller(ChartBaseSeries serie, int currentPointIndex, double newPointX, ref double min, ref double max)
        {
            double oldPointDateIndex = serie.GetValue(currentPointIndex - 1, 0);
            double oldPointYValue = serie.GetValue(currentPointIndex - 1, 1);
            double currPointDateIndex = serie.GetValue(currentPointIndex, 0);
            double currPointYValue = serie.GetValue(currentPointIndex, 1);
            double newPointY = oldPointYValue + ((newPointX - oldPointDateIndex) * (currPointYValue - oldPointYValue)) / (currPointDateIndex - oldPointDateIndex);

            min = System.Math.Min(min, newPointY);
            max = System.Math.Max(max, newPointY);
        }

        public void Dispose()
        {
            series.Clear();
        }
    }
}
