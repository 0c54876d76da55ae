/*
 * Describes the Monte-Carlo algorithm and exposes its iteration count as a user setting, which the
 * algorithm copies in Initialize.
 */
namespace BacktestOptimizePanel;

using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

public sealed class MonteCarloOptimizationAlgorithmMetadata : OptimizationAlgorithmMetadata
{
	public override string Name => "Monte-Carlo";
	/// <summary>
	/// Stays 0 until the Settings setter assigns it, and Initialize copies whatever value it holds.
	/// </summary>
	public int IterationsCount { get; private set; }

	public override IList<SettingItem> Settings
	{
		get
		{
			var result = new List<SettingItem>
			             {
					             new SettingItemInteger(nameof(IterationsCount), IterationsCount, default)
					             {
							             // The editor restricts the count to whole steps of 1,
							             // from 1 to int.MaxValue.
							             Text = loc._("Iterations count"),
							             Increment = 1,
							             Minimum = 1,
							             Maximum = int.MaxValue
					             }
			             };

			return result;
		}
		set
		{
			foreach (var setting in value)
			{
				// The cast requires a boxed int.
				if (setting.Name == nameof(IterationsCount))
					IterationsCount = (int)setting.Value;
			}
		}
	}

	internal override Type GetAlgorithmType()
	{
		return typeof(MonteCarloOptimizationAlgorithm);
	}
}
