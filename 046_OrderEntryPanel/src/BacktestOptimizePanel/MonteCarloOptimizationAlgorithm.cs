/*
 * Issues a fixed number of random parameter sets, 100 by default or IterationsCount from matching
 * metadata. Sampling is the same as in the Las-Vegas algorithm: uniform in [Min, Max], rounded to
 * the increment and clamped. IsFinished depends on curIndex, which counts sets handed out, not on
 * results received. SetTargetValue only counts results into finishedCount, which is the value
 * Settings persists and restores into both counters.
 */
namespace BacktestOptimizePanel;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

public sealed class MonteCarloOptimizationAlgorithm : OptimizationAlgorithmBase
{
	private OptimizationValueItem[] optimizationValues;
	private Dictionary<string, Random> randoms;

	private int iterationsCount;
	private int curIndex;
	private int finishedCount;
	private IProgress<string> progress;

	public static OptimizationAlgorithmMetadata GetInfo()
	{
		return new MonteCarloOptimizationAlgorithmMetadata();
	}

	public override IList<SettingItem> Settings
	{
		get
		{
			return new List<SettingItem>
			       {
					       new SettingItemInteger("finishedCount", finishedCount, default)
					       {
							       VisibilityMode = VisibilityMode.NoDispaly
					       }
			       };
		}
		set
		{
			foreach (var setting in value)
			{
				if (setting.Name == "finishedCount")
					curIndex = finishedCount = (int)setting.Value;
			}

			ReportProgress();
		}
	}

	/// <summary>
	/// This default stays in force when Initialize receives metadata of another type.
	/// </summary>
	public MonteCarloOptimizationAlgorithm()
	{
		iterationsCount = 100;
	}

	public override void Initialize(OptimizationAlgorithmMetadata algorithmMetadata, IEnumerable<OptimizationValueItem> optimizationValues, CancellationToken token, IProgress<string> progress)
	{
		this.progress = progress;
		this.progress?.Report("Initializing...");

		curIndex = 0;

		if (algorithmMetadata is MonteCarloOptimizationAlgorithmMetadata monteCarloOptimizationAlgorithmMetadata)
		{
			iterationsCount = monteCarloOptimizationAlgorithmMetadata.IterationsCount;
		}

		this.optimizationValues = optimizationValues.ToArray();
		randoms = optimizationValues.ToDictionary(x => x.Key, x => new Random());

		ReportProgress();
	}

	public override (string key, IEnumerable<OptimizationParametrValue>) GetParamtersForTargetCalucation(CancellationToken token)
	{
		// Counted before sampling, so the progress report shows this set as started.
		curIndex++;

		var parameters = new List<OptimizationParametrValue>();

		foreach (OptimizationValueItem item in optimizationValues)
		{
			Random random = randoms[item.Key];
			// For example, Min 0, Max 50 and NextDouble 0.5 give 25 before rounding to the
			// increment.
			parameters.Add(new OptimizationParametrValue
			               {
					               Key = item.Key, Value = Math.Max(item.Min, Math.Min(item.Max, (item.Min + (item.Max - item.Min) * random.NextDouble()).RoundToIncrement(item.Increment)))
			               });
		}

		ReportProgress();
		return (Guid.NewGuid().ToString(), parameters);
	}

	public override bool IsFinished(CancellationToken token)
	{
		return curIndex > iterationsCount;
	}

	public override void SetTargetValue(string key, double trgetFunctionValue)
	{
		finishedCount++;

		ReportProgress();
	}

	private void ReportProgress()
	{
		progress?.Report($"Total: {iterationsCount} Started: {curIndex}");
	}
}
