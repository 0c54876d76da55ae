/*
 * Algorithm kinds for the stat matrix: Correlation or RSquare.
 */
namespace StatMatrixPanel.Core.Algorithm;

public enum AlgorithmType
{
    Correlation,

    RSquare,
}
