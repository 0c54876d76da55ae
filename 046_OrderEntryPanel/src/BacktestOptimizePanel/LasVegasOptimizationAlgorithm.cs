/*
 * Samples random parameter sets until the best target value received reaches a finish threshold
 * taken from the metadata. Each set draws every parameter uniformly between Min and Max, rounds it
 * to the increment and clamps it back into range. No set is stored, so the key passed to
 * SetTargetValue is not used. The Settings property persists the best value so far.
 */
namespace BacktestOptimizePanel;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

public sealed class LasVegasOptimizationAlgorithm : OptimizationAlgorithmBase
{
	private OptimizationValueItem[] optimizationValues;
	private Dictionary<string, Random> randoms;

	private double finishTargetValue;
	private double maxTargetValue;
	private IProgress<string> progress;

	public static OptimizationAlgorithmMetadata GetInfo()
	{
		return new LasVegasOptimizationAlgorithmMetadata();
	}

	public override IList<SettingItem> Settings
	{
		get
		{
			return new List<SettingItem>
			       {
					       new SettingItemDouble("maxTargetValue", maxTargetValue, default)
					       {
							       VisibilityMode = VisibilityMode.NoDispaly
					       }
			       };
		}
		set
		{
			foreach (var setting in value)
			{
				if (setting.Name == "maxTargetValue")
					maxTargetValue = (double)setting.Value;
			}

			ReportProgress();
		}
	}

	public override void Initialize(OptimizationAlgorithmMetadata algorithmMetadata, IEnumerable<OptimizationValueItem> optimizationValues, CancellationToken token, IProgress<string> progress)
	{
		this.progress = progress;
		this.progress?.Report("Initializing...");

		this.optimizationValues = optimizationValues.ToArray();
		// One Random per parameter key; ToDictionary throws if two items share a key.
		randoms = optimizationValues.ToDictionary(x => x.Key, x => new Random());

		// With any other metadata type, finishTargetValue keeps its earlier value, which starts at
		// 0.
		if (algorithmMetadata is LasVegasOptimizationAlgorithmMetadata lasVegasOptimizationAlgorithmMetadata)
		{
			finishTargetValue = lasVegasOptimizationAlgorithmMetadata.FinishTargetValue;
		}

		// Starting at negative infinity makes the first result the maximum. It also means that
		// saved settings must be applied after Initialize, or this line overwrites the restored
		// maximum.
		maxTargetValue = double.NegativeInfinity;
		ReportProgress();
	}

	public override (string key, IEnumerable<OptimizationParametrValue>) GetParamtersForTargetCalucation(CancellationToken token)
	{
		var parameters = new List<OptimizationParametrValue>();

		foreach (OptimizationValueItem item in optimizationValues)
		{
			Random random = randoms[item.Key];
			// Min 10, Max 20 and NextDouble 0.37 give 13.7 before rounding. Max(Min, Min(Max,
			// ...)) then pulls back any rounded value that lands outside [Min, Max].
			parameters.Add(new OptimizationParametrValue
			               {
					               Key = item.Key, Value = Math.Max(item.Min, Math.Min(item.Max, (item.Min + (item.Max - item.Min) * random.NextDouble()).RoundToIncrement(item.Increment)))
			               });
		}

		return (Guid.NewGuid().ToString(), parameters);
	}

	public override bool IsFinished(CancellationToken token)
	{
		return maxTargetValue >= finishTargetValue;
	}

	public override void SetTargetValue(string key, double trgetFunctionValue)
	{
		maxTargetValue = Math.Max(maxTargetValue, trgetFunctionValue);

		ReportProgress();
	}

	private void ReportProgress()
	{
		progress?.Report($"Max received target function value: {maxTargetValue}");
	}
}
