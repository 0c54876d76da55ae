/*
 * Returns a double from two arrays. Because they are passed by ref, Calculate can replace either
 * of the caller's arrays.
 */
namespace StatMatrixPanel.Core.Algorithm;

public interface IAlgorithm
{
    double Calculate(ref double[] l1, ref double[] l2);
}
