/*
 * Defines the contract for optimization algorithms. An algorithm is set up by Initialize, then
 * reports whether it is finished, hands out keyed parameter sets and receives the target value
 * computed for each key. The implementations here fill their state in Initialize, so the other
 * members depend on it running first. Settings exposes resumable state.
 */
namespace BacktestOptimizePanel;

using System;
using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer;

public abstract class OptimizationAlgorithmBase : IDisposable, ICustomizable
{
	public abstract void Initialize(OptimizationAlgorithmMetadata algorithmMetadata,
	                                IEnumerable<OptimizationValueItem> optimizationValues,
	                                CancellationToken token,
	                                IProgress<string> progress);

	public abstract bool IsFinished(CancellationToken token);
	public abstract (string key, IEnumerable<OptimizationParametrValue>) GetParamtersForTargetCalucation(CancellationToken token);
	public abstract void SetTargetValue(string key, double trgetFunctionValue);

	public virtual IList<SettingItem> Settings
	{
		get
		{
			var result = new List<SettingItem>();
			return result;
		}
		set
		{
			// Algorithms that do not override Settings cannot have their state restored: assigning
			// settings throws, while reading them returns an empty list.
			throw new NotImplementedException("Current algorithm not support restore state and resume optimization");
		}
	}

	public virtual void Dispose()
	{
	}
}
