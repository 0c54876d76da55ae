/*
 * Computes the Pearson correlation coefficient of two series in a single pass from running sums.
 * Covariance is sumXY/n − (sumX/n)(sumY/n), and each deviation is the square root of the matching
 * variance. For x = {1,2,3} and y = {2,4,6}, covariance is 1.333, the deviations are 0.816 and
 * 1.633, and the result is 1.
 */
namespace StatMatrixPanel.Core.Algorithm
{
    using System;
    using System.Linq;

    internal sealed class CorrelationAlgorithm : IAlgorithm
    {
        public double Calculate(ref double[] l1, ref double[] l2)
        {
            double sumX = 0;
            double sumY = 0;
            double sumXX = 0;
            double sumYY = 0;
            double sumXY = 0;

            // The count comes from l1, so l2 must have at least as many values; a constant series
            // makes one divisor zero.
            int count = l1.Count();
            for (int i = 0; i < count; i++)
            {
                var x = l1[i];
                var y = l2[i];
                sumX += x;
                sumXX += x * x;
                sumY += y;
                sumYY += y * y;
                sumXY += x * y;
            }

            double varX = Math.Sqrt((sumXX / count) - (sumX * sumX / count / count));
            double varY = Math.Sqrt((sumYY / count) - (sumY * sumY / count / count));
            return ((sumXY / count) - (sumX * sumY / count / count)) / varX / varY;
        }
    }
}
