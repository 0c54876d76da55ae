/*
 * Builds every combination of parameter values on each parameter's Min-to-Max grid during
 * Initialize, then hands the combinations out one at a time in list order.
 * GetParamtersForTargetCalucation returns the set at curIndex and advances it. SetTargetValue only
 * counts results and ignores the value. IsFinished compares that count with the list size. The
 * Settings property carries finishedCount, so applying saved settings after Initialize resumes
 * from that position.
 */
namespace BacktestOptimizePanel;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

public sealed class BruteforceOptimizationAlgorithm : OptimizationAlgorithmBase
{
	/// <summary>
	/// Grid of parameter sets, each paired with a fresh Guid key; the first entry has every
	/// parameter at its Min.
	/// </summary>
	private List<(string key, IEnumerable<OptimizationParametrValue>)> parametersSets;
	private int curIndex;
	private int finishedCount;
	private IProgress<string> progress;

	public static OptimizationAlgorithmMetadata GetInfo()
	{
		return new BruteforceOptimizationAlgorithmMetadata();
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

	public override void Initialize(OptimizationAlgorithmMetadata algorithmMetadata, IEnumerable<OptimizationValueItem> optimizationValues, CancellationToken token, IProgress<string> progress)
	{
		this.progress = progress;
		this.progress?.Report("Initializing...");

		curIndex = 0;
		finishedCount = 0;

		parametersSets = new List<(string key, IEnumerable<OptimizationParametrValue>)>();

		var startParameters = optimizationValues.Select(i => new OptimizationParametrValue {Key = i.Key, Value = i.Min})
		                                        .ToList();
		parametersSets.Add((Guid.NewGuid().ToString(), startParameters));

		Dictionary<string, OptimizationValueItem> optimizationValuesDict = optimizationValues.ToDictionary(i => i.Key, i => i);

		foreach (OptimizationValueItem item in optimizationValues)
		{
			if (item.Increment == 0)
				continue;

			// i1 snapshots the count so that sets added in this pass are not expanded again for
			// the same item. For example, with A 1..3 step 1 and B 0..1 step 1, the list starts as
			// {1,0}. The A pass adds {2,0} and {3,0}, and the B pass adds a B=1 copy of each of
			// those three sets, giving 6.
			for (int i1 = parametersSets.Count, i = 0; i < i1; i++)
			{
				// Decimal accumulation keeps the repeated additions exact, so a Max such as 0.3
				// reached in 0.1 steps is still included by the <= test.
				decimal tmpValue = (decimal)item.Min + (decimal)item.Increment;

				while (tmpValue <= (decimal)item.Max)
				{
					// A cancellation leaves the list partly built and skips the final progress
					// report.
					if (token.IsCancellationRequested)
						return;

					var parameters = parametersSets[i].Item2.Select(x => new OptimizationParametrValue
					                       {
							                       Key = x.Key,
							                       Value = x.Key == item.Key ? (double)tmpValue : x.Value
					                       })
					                                  .ToArray();

					parametersSets.Add((Guid.NewGuid().ToString(), parameters));
					tmpValue += (decimal)item.Increment;
				}
			}
		}

		ReportProgress();
	}

	public override bool IsFinished(CancellationToken token)
	{
		return finishedCount >= parametersSets.Count;
	}

	public override (string key, IEnumerable<OptimizationParametrValue>) GetParamtersForTargetCalucation(CancellationToken token)
	{
		// Callers must keep curIndex below parametersSets.Count, or the list indexer throws.
		var parameters = parametersSets[curIndex];
		curIndex++;

		return parameters;
	}

	public override void SetTargetValue(string key, double trgetFunctionValue)
	{
		finishedCount++;

		ReportProgress();
	}

	private void ReportProgress()
	{
		progress?.Report($"Total: {parametersSets.Count} Finished: {finishedCount}");
	}
}
