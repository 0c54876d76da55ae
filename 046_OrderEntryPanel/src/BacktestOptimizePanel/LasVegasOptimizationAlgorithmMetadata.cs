/*
 * Describes the Las-Vegas algorithm and exposes its single user setting, the finish target value.
 * The algorithm copies this value in Initialize and uses it as its stop threshold.
 */
namespace BacktestOptimizePanel;

using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

public sealed class LasVegasOptimizationAlgorithmMetadata : OptimizationAlgorithmMetadata
{
	public override string Name => "Las-Vegas";
	public double FinishTargetValue { get; private set; }

	public override IList<SettingItem> Settings
	{
		get
		{
			var result = new List<SettingItem>
			             {
					             new SettingItemDouble(nameof(FinishTargetValue), FinishTargetValue, default)
					             {
							             Text = loc._("Finish target value"),
							             Increment = 0.001,
							             DecimalPlaces = 3
					             }
			             };

			return result;
		}
		set
		{
			foreach (var setting in value)
			{
				// The cast requires the setting to hold a boxed double; any other value type
				// throws.
				if (setting.Name == nameof(FinishTargetValue))
					FinishTargetValue = (double)setting.Value;
			}
		}
	}

	internal override Type GetAlgorithmType()
	{
		return typeof(LasVegasOptimizationAlgorithm);
	}
}
