/*
 * Saves and restores the state of an optimization run as six XML settings files in a folder keyed
 * by the strategy. Save writes all six files from the public fields and creates the folder if
 * needed. Load reads the files in a fixed order and throws at the first missing file. It deletes
 * the folder only after all six have been read, so a complete saved state can be restored once.
 * Saved strategy settings are merged by name into the live strategy's settings rather than
 * replacing them.
 */
namespace BacktestOptimizePanel;

using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;

using SimulationEnvironmentControls.Models;

internal sealed class DataToResumeOptimization
{
	private readonly string folderToSave;
	/// <summary>
	/// Save dereferences every one of these fields, so each must be set before Save is called, or
	/// it throws.
	/// </summary>
	public BacktestingEnvironment backtestingEnvironment;
	public StrategyInfo strategyInfo;
	/// <summary>
	/// This is the same list as strategyInfo.Settings, so values merged by Load go straight into
	/// the strategy's own settings.
	/// </summary>
	public IList<SettingItem> strategySettings;
	public OptimizationSettings optimizationSettings;
	public OptimizationValues optimizationValues;
	public OptimizationTargetFunction optimizationTargetFunction;
	/// <summary>
	/// Written and read as a flat settings list with no merging; it is kept apart from the strategy
	/// settings.
	/// </summary>
	public IList<SettingItem> algorithmStateSettings;

	public DataToResumeOptimization(StrategyInfo strategyInfo)
	{
		this.strategyInfo = strategyInfo;
		strategySettings = strategyInfo.Settings;
		// The strategy key is encoded for use in a file path, giving each strategy one slot. A
		// later Save overwrites the same six file names.
		folderToSave = Path.Combine(Const.SCRIPTS_DATA_PATH, "OptimizationProcessState", strategyInfo.Key.ToString().EncodeFilePathPart());
	}

	/// <summary>
	/// Fills the fields from disk. Every failure raises a plain Exception whose message names the
	/// missing piece, and the fields read before it keep their new values.
	/// </summary>
	public void Load()
	{
		if (!Directory.Exists(folderToSave))
		{
			throw new Exception("Nothing to restore");
		}

		string backtestingEnvironmentStrategyPath = Path.Combine(folderToSave, "backtestingEnvironment.xml");

		if (!File.Exists(backtestingEnvironmentStrategyPath))
		{
			throw new Exception("No backtesting environment");
		}

		Version version;
		backtestingEnvironment = new BacktestingEnvironment
		{
				Settings = Serializer.DeserializeXML(backtestingEnvironmentStrategyPath, out version, SettingItem.DesserrializationFabric)
				                     .ConvertAll(x => (SettingItem)x)
		};

		string algorithmSettingsPath = Path.Combine(folderToSave, "strategySettings.xml");

		if (!File.Exists(algorithmSettingsPath))
		{
			throw new Exception("No strategy settings");
		}

		// Only saved items whose name matches a current strategy setting are applied. Unknown
		// saved names are dropped, and current settings missing from the file keep their values.
		foreach (SettingItem i in Serializer.DeserializeXML(algorithmSettingsPath, out version, SettingItem.DesserrializationFabric)
		                                    .ConvertAll(x => (SettingItem)x))
		{
			SettingItem item = strategySettings.GetItemByName(i.Name);

			if (item != null)
			{
				item.Value = i.Value;
			}
		}

		string optimizerSettingsPath = Path.Combine(folderToSave, "optimizerSettings.xml");

		if (!File.Exists(optimizerSettingsPath))
		{
			throw new Exception("No optimization settings");
		}

		optimizationSettings = new OptimizationSettings
		{
				Settings = Serializer.DeserializeXML(optimizerSettingsPath, out version, SettingItem.DesserrializationFabric)
				                     .ConvertAll(x => (SettingItem)x)
		};

		string optimizationValuesSettingsPath = Path.Combine(folderToSave, "optimizationValues.xml");

		if (!File.Exists(optimizationValuesSettingsPath))
		{
			throw new Exception("No optimization values function");
		}

		optimizationValues = new OptimizationValues
		{
				Settings = Serializer.DeserializeXML(optimizationValuesSettingsPath, out version, SettingItem.DesserrializationFabric)
				                     .ConvertAll(x => (SettingItem)x)
		};

		string optimizationTargetFunctionSettingsPath = Path.Combine(folderToSave, "optimizationTargetFunction.xml");

		if (!File.Exists(optimizationTargetFunctionSettingsPath))
		{
			throw new Exception("No optimization target function");
		}

		optimizationTargetFunction = new OptimizationTargetFunction
		{
				Settings = Serializer.DeserializeXML(optimizationTargetFunctionSettingsPath, out version, SettingItem.DesserrializationFabric)
				                     .ConvertAll(x => (SettingItem)x)
		};

		string algorithmStatePath = Path.Combine(folderToSave, "algorithmStateSettings.xml");

		if (!File.Exists(algorithmStatePath))
		{
			throw new Exception("No algorithm settings");
		}

		algorithmStateSettings = Serializer.DeserializeXML(algorithmStatePath, out version, SettingItem.DesserrializationFabric)
		                                   .ConvertAll(x => (SettingItem)x);

		// Reached only when all six files have loaded; any earlier throw leaves the folder on disk
		// for another attempt.
		Directory.Delete(folderToSave, true);
	}

	/// <summary>
	/// The file names written here must match those that Load looks for.
	/// </summary>
	public void Save()
	{
		if (!Directory.Exists(folderToSave))
		{
			Directory.CreateDirectory(folderToSave);
		}

		string backtestingEnvironmentFilePath = Path.Combine(folderToSave, "backtestingEnvironment.xml");
		Serializer.SerializeXML(backtestingEnvironmentFilePath, new List<IXElementSerialization>(backtestingEnvironment.Settings));

		string strategySettingsFilePath = Path.Combine(folderToSave, "strategySettings.xml");
		Serializer.SerializeXML(strategySettingsFilePath, new List<IXElementSerialization>(strategySettings));

		string optimizerSettingsFilePath = Path.Combine(folderToSave, "optimizerSettings.xml");
		Serializer.SerializeXML(optimizerSettingsFilePath, new List<IXElementSerialization>(optimizationSettings.Settings));

		string optimizationValuesFilePath = Path.Combine(folderToSave, "optimizationValues.xml");
		Serializer.SerializeXML(optimizationValuesFilePath, new List<IXElementSerialization>(optimizationValues.Settings));

		string optimizationTargetFunctionFilePath = Path.Combine(folderToSave, "optimizationTargetFunction.xml");
		Serializer.SerializeXML(optimizationTargetFunctionFilePath, new List<IXElementSerialization>(optimizationTargetFunction.Settings));

		string algorithmStateFilePath = Path.Combine(folderToSave, "algorithmStateSettings.xml");
		Serializer.SerializeXML(algorithmStateFilePath, new List<IXElementSerialization>(algorithmStateSettings));
	}
}
