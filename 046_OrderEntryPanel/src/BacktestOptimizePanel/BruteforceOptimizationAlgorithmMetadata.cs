/*
 * Gives the brute-force algorithm its display name and links this metadata to the
 * BruteforceOptimizationAlgorithm type.
 */
namespace BacktestOptimizePanel;

using System;

public sealed class BruteforceOptimizationAlgorithmMetadata : OptimizationAlgorithmMetadata
{
	public override string Name => "Bruteforce";

	internal override Type GetAlgorithmType()
	{
		return typeof(BruteforceOptimizationAlgorithm);
	}
}
