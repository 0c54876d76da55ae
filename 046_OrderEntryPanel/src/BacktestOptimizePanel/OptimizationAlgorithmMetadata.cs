/*
 * Base description of an optimization algorithm: a display name, the algorithm type it maps to,
 * and optional user settings.
 */
namespace BacktestOptimizePanel;

using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

public abstract class OptimizationAlgorithmMetadata : ICustomizable, IComparable
{
	public abstract string Name { get; }

	internal abstract Type GetAlgorithmType();

	public virtual IList<SettingItem> Settings
	{
		get
		{
			var result = new List<SettingItem>();
			return result;
		}
		set
		{
		}
	}

	public OptimizationAlgorithmMetadata()
	{
	}

	protected OptimizationAlgorithmMetadata(OptimizationAlgorithmMetadata algorithmMetadata)
	{
		// Copies the source's settings through the virtual Settings property, so a subclass's
		// overrides run here.
		Settings = algorithmMetadata.Settings;
	}

	[NotPublished]
	public int CompareTo(object obj)
	{
		// Compares the other object's Name with this one, which gives reverse alphabetical order.
		// For example, "Bruteforce" sorts after "Monte-Carlo".
		return (obj as OptimizationAlgorithmMetadata).Name.CompareTo(Name);
	}
}
