/*
 * Returns the square of the Pearson coefficient, computed in two passes over mean-centred values.
 * The result lies between 0 and 1 and the sign is lost: r = −0.8 and r = 0.8 both give 0.64.
 */
namespace StatMatrixPanel.Core.Algorithm
{
    using System;
    using System.Linq;

    internal sealed class RSquaredAlgorithm : IAlgorithm
    {
        public double Calculate(ref double[] l1, ref double[] l2)
        {
            // Average throws InvalidOperationException on an empty array, so both series need at
            // least one value, and l2 must be at least as long as l1.
            double mean1 = l1.Average();
            double mean2 = l2.Average();

            double numerator = 0;
            double leftSum = 0;
            double rightSum = 0;

            for (int i = 0; i < l1.Length; i++)
            {
                var v1 = l1[i] - mean1;
                var v2 = l2[i] - mean2;

                numerator += v1 * v2;
                leftSum += v1 * v1;
                rightSum += v2 * v2;
            }

            var pearson = numerator / Math.Sqrt(leftSum * rightSum);

            return pearson * pearson;
        }
    }
}
