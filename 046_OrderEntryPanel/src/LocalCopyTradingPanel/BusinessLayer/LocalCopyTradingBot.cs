/*
 * Runs one copy-trading bot: the source connection and account come from the base entity, and the
 * `Dependencies` array holds the target connections and accounts; the bot builds one of three copy
 * algorithms and writes logs to a folder named after itself. The constructor only sets defaults,
 * and the `Settings` setter restores saved state. `Initialize` must run after both, because it
 * creates the logger, subscribes to this object's property changes and builds the algorithm.
 * Changes to `IsActive` and `Name` reach `OnActiveChanged` and `OnNameChanged` through that
 * subscription. `Dispose` unhooks all of this and disposes the algorithm, logger and dependencies.
 */
namespace LocalCopyTradingPanel.BusinessLayer;

using global::LocalCopyTradingPanel.BusinessLayer.Algorithms;
using global::LocalCopyTradingPanel.BusinessLayer.Logging;
using global::LocalCopyTradingPanel.BusinessLayer.SymbolsMapping;
using global::LocalCopyTradingPanel.Misc;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Plugins;
using Utils = TradingPlatform.PresentationLayer.Plugins.FilesHelper;

/// <summary>
/// Represent local copy trading bot. All that you need for that is to
/// define dependencies (source connection + account) and one or multiple targets (connection + account)
/// to start copy trading
/// </summary>
internal class LocalCopyTradingBot : LocalCopyTradingEntity, IUniqueID, ICopyTradingBotContext, ICopyTradingContext
{
	private string name;
	private string description;
	private LocalCopyTradingDependency[] dependencies;

	private CopyTradingAlgorithmType algorithmType;
	private CopyTradingAlgorithm algorithm;

	private string folderPath;
	private readonly LocalCopyTradingBotSettings copySettings;
	/// <summary>
	/// Set only at the end of `Initialize`; until then the `AlgorithmType` setter stores the type
	/// without building an algorithm.
	/// </summary>
	private bool isInitialized;

	public string UniqueId { get; private set; }

	[Bindable("name")]
	public string Name
	{
		get => name;
		set => SetValue(ref name, value);
	}

	string ICopyTradingBotContext.BotName => Name;

	[Bindable("description")]
	public string Description
	{
		get => description;
		set => SetValue(ref description, value);
	}

	[Bindable("items")]
	public LocalCopyTradingDependency[] Dependencies
	{
		get => dependencies;
		set => SetValue(ref dependencies, value);
	}

	/// <summary>
	/// The property pattern excludes dependencies whose `Account` is null as well as those whose
	/// account is not in the `Fine` state.
	/// </summary>
	public IEnumerable<LocalCopyTradingDependency> ActiveDependencies => Dependencies
			.Where(d => d.IsActive && d.Account is { State: BusinessObjectState.Fine });

	public override Connection Connection
	{
		get => base.Connection;
		// A new source connection can make a target match the source, so the recursion check runs
		// again after the algorithm receives the connection.
		set
		{
			base.Connection = value;
			if (algorithm != null)
				algorithm.ParentConnection = value;
			CheckDependencies();
		}
	}

	public ILocalCopyLogger Logger { get; private set; }

	public event EventHandler<LocalCopyTradingEventArgs> NewLog;

	internal DateTime? ClearLogsDateTime { get; set; }

	private CopyTradingAlgorithmType AlgorithmType
	{
		get => algorithmType;
		set
		{
			// Returns early only when an algorithm exists and the type is unchanged; before the
			// first build the value is always stored.
			if (algorithm != null && algorithmType == value)
				return;

			algorithmType = value;

			if (!isInitialized)
				return;

			// After initialization, any change of type disposes the running algorithm and builds a
			// new one.
			InitializeAlgorithm();
		}
	}

	LocalCopyTradingBotSettings ICopyTradingBotContext.Settings => copySettings;

	public LocalCopyTradingBot()
	{
		// Part of the logger name and folder path; the `Settings` setter may replace it with a
		// saved id.
		UniqueId = Guid.NewGuid().ToShortString();
		Dependencies = [];
		SymbolsMapper = new CopyTradingSymbolsMapper(null);

		copySettings = new LocalCopyTradingBotSettings();

		// Runs before `isInitialized` is true, so this only records the default type.
		AlgorithmType = CopyTradingAlgorithmType.PositionCopying;
	}

	public void Initialize()
	{
		// The folder depends on `Name` and `UniqueId`, so they must already be restored when this
		// runs.
		folderPath = GetFolderPath();
		var logsFolderPath = Path.Combine(folderPath, "logs");

		Logger = new LocalCopyLogger(new LoggerConfig
		{
			LoggerName = Name + "(" + UniqueId + ")",
			OutputFolderPath = logsFolderPath,
			Scope = LoggerScope.LocalCopyTrading
		}, copySettings);
		Logger.NewLog += LoggerOnNewLog;

		PropertyChanged += LocalCopyTradingBot_PropertyChanged;

		// The logger is created first because the algorithm and the property-change handler both
		// log; the flag is set afterwards so that later type changes rebuild the algorithm.
		InitializeAlgorithm();
		isInitialized = true;

		Logger.DebugLog(Connection?.Name, "Initialization finished", nameof(Initialize));
	}

	private void InitializeAlgorithm()
	{
		// Unhooks and disposes the previous algorithm so that it can no longer deactivate the bot.
		DisposeAlgorithm();

		// Any type other than request or position copying falls through to the portfolio
		// algorithm.
		algorithm = algorithmType switch
		{
			CopyTradingAlgorithmType.RequestCopying => new RequestCopyTradingAlgorithm(this),
			CopyTradingAlgorithmType.PositionCopying => new PositionCopyTradingAlgorithm(this),
			_ => new PortfolioCopyTradingAlgorithm(this),
		};

		algorithm.ParentConnection = Connection;
		algorithm.Initialize();

		algorithm.DeactivationRequired += AlgorithmOnDeactivationRequired;
	}

	private void DisposeAlgorithm()
	{
		if (algorithm == null)
			return;

		algorithm.DeactivationRequired -= AlgorithmOnDeactivationRequired;

		algorithm.Dispose();
	}

	protected internal override void ReinitializeCache()
	{
		foreach (var dependency in Dependencies)
			dependency.ReinitializeCache();

		base.ReinitializeCache();
	}

	public override bool IsOrderLinked(string orderId)
	{
		return Dependencies.Any(dependency => dependency.IsOrderLinked(orderId));
	}

	public override void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e)
	{
		base.OnConnectionStateChanged(connection, e);

		if (!IsActive)
			return;

		// Symbol maps are refreshed for each dependency on a connection other than the bot's own,
		// before the filters below run.
		var copyDependencies = Dependencies.Where(d => d.ConnectionId != ConnectionId);
		foreach (var dependency in copyDependencies)
		{
			dependency.SymbolsMapper.UpdateMaps();
		}

		// No prompt is shown when every dependency shares the bot's connection, or when the
		// changed connection is neither the bot's nor any dependency's. Example: the bot is on A
		// and a target is on B; if B goes from Connected to Reconnecting, the prompt appears.
		var allDependenciesUsingSameConnection = Dependencies.All(d => d.ConnectionId == ConnectionId);
		var noneDependenciesUsingChangedConnection = connection.Id != ConnectionId
				&& Dependencies.All(d => d.ConnectionId != connection.Id);
		if (allDependenciesUsingSameConnection || noneDependenciesUsingChangedConnection)
			return;

		switch (e.NewState)
		{
			case ConnectionState.Disconnected or ConnectionState.Reconnecting or ConnectionState.ConnectedBroken
				when e.PreviousState == ConnectionState.Connected:
				{
					Application.Instance.Notifications.ShowConfirmation(
						$"{connection.Name} {loc._("connection lost. Copy trading can get out of sync. Do you want to continue copy trading")} ({Name})?",
						result =>
						{
							// Any answer other than Yes, for example No, stops the bot.
							if (result == MessageBoxResult.Yes)
							{
								//do nothing
								return;
							}

							IsActive = false;
						});

					break;
				}
		}
	}

	public override string ToString()
	{
		return Connection?.Name;
	}

	public override void Dispose()
	{
		base.Dispose();

		DisposeAlgorithm();

		PropertyChanged -= LocalCopyTradingBot_PropertyChanged;
		if (Logger != null)
		{
			Logger.NewLog -= LoggerOnNewLog;
			Logger.Dispose();
		}

		// Goes through the `Connection` setter, so the recursion check also runs here.
		Connection = null;
		foreach (var dependency in Dependencies)
			dependency.Dispose();
	}

	private void LocalCopyTradingBot_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
	{
		switch (e.PropertyName)
		{
			case nameof(IsActive):
				OnActiveChanged();
				break;
			case nameof(Name):
				OnNameChanged();
				break;
		}
	}

	private void AlgorithmOnDeactivationRequired(object sender, EventArgs e)
	{
		// Turning `IsActive` off triggers `OnActiveChanged` through the property-change handler
		// before the bot is passed to the manager's `Edit`.
		IsActive = false;
		LocalCopyTradingManager.Instance.Edit(this);
	}

	/// <summary>
	/// A dependency counts as recursive when it has the bot's connection id and the same account
	/// id. Two null accounts also compare equal, so on the same connection they match too. Each
	/// match loses its account and an error is logged.
	/// </summary>
	public void CheckDependencies()
	{
		var recursiveDependencies = Dependencies.Where(IsRecursiveDependency).ToArray();
		if (!recursiveDependencies.Any())
			return;

		foreach (var recursiveDependency in recursiveDependencies)
		{
			recursiveDependency.Account = null;
			Logger.LogError(recursiveDependency.ToString(), "Recursive was found, selected account was dropped, check bot settings please");
		}
	}

	public List<LocalCopyTradingLoggerEvent> LoadLogsHistory(DateTime from, DateTime to)
	{
		return Logger.GetHistory(from, to);
	}

	private bool IsRecursiveDependency(LocalCopyTradingDependency dependency)
	{
		return dependency.ConnectionId == ConnectionId && dependency.Account?.Id == Account?.Id;
	}

	private void OnActiveChanged()
	{
		if (IsActive)
		{
			Logger.LogSystem(ToString(), loc._("Bot has been started"));
		}
		else
		{
			Logger.LogSystem(ToString(), loc._("Bot has been stopped"));
			// On stop, every dependency's relations are cleared before the algorithm is told of
			// the change.
			foreach (var dependency in Dependencies)
				dependency.ClearRelations();
		}

		algorithm.OnActiveChanged();
	}

	private void OnNameChanged()
	{
		// The logger is redirected first, then the old folder is copied and deleted. A failure is
		// only logged, and `folderPath` still moves to the new path.
		var newFolderPath = GetFolderPath();
		if (folderPath == newFolderPath)
			return;

		Logger.ChangeFolderPath(newFolderPath);
		try
		{
			Utils.CopyFolder(folderPath, newFolderPath);

			Directory.Delete(folderPath, true);
		}
		catch (Exception e)
		{
			Core.Instance.Loggers.Log(e);
		}

		folderPath = newFolderPath;
	}

	private string GetFolderPath()
	{
		// Example: a bot named "Main" with id x logs under `LocalCopyTrading/Main(x)` inside the
		// platform logs folder.
		return Path.Combine(Utils.PathLogsFolder, "LocalCopyTrading", Name + "(" + UniqueId + ")");
	}

	private void LoggerOnNewLog(object sender, LocalCopyTradingEventArgs e)
	{
		NewLog?.Invoke(this, e);
	}

	public override IList<SettingItem> Settings
	{
		get
		{
			// Identity, symbol map and relations are stored as hidden items, with one nested
			// "relation" group per dependency. The visible algorithm selector lists every enum
			// value under its localized description, and the bot's copy settings are appended at
			// the end.
			var settings = base.Settings;
			settings.Add(new SettingItemString("id", UniqueId) { VisibilityMode = VisibilityMode.AlwaysHidden });
			settings.Add(new SettingItemString("name", Name) { VisibilityMode = VisibilityMode.AlwaysHidden });
			settings.Add(new SettingItemString("description", Description) { VisibilityMode = VisibilityMode.AlwaysHidden });
			settings.Add(new SettingItemGroup("symbolsMap", SymbolsMapper.Settings) { VisibilityMode = VisibilityMode.AlwaysHidden });

			settings.Add(new SettingItemGroup("relations",
					[.. Dependencies.Select(r => new SettingItemGroup("relation", r.Settings) as SettingItem)]) { VisibilityMode = VisibilityMode.AlwaysHidden });

			var items = Enum.GetValues<CopyTradingAlgorithmType>()
				.Select(at => new SelectItem(loc._(at.GetDescription()), (int)at))
				.ToList();

			settings.Add(new SettingItemSelectorLocalized("algorithmType", (int)AlgorithmType, items) { Text = loc._("Algorithm") });
			settings.AddRange(copySettings.Settings);
			return settings;
		}
		set
		{
			base.Settings = value;

			UniqueId = value.GetValueOrDefault(UniqueId, "id");
			Name = value.GetValueOrDefault(Name, "name");
			Description = value.GetValueOrDefault(Description, "description");

			// A list with more than one item but no `algorithmType` is read as request copying.
			// Otherwise the saved value is used, or the default 1 when it is missing.
			if (value.Count > 1 && !value.TryGetValue<int>("algorithmType", out _))
				AlgorithmType = CopyTradingAlgorithmType.RequestCopying;
			else
				AlgorithmType = (CopyTradingAlgorithmType)value.GetValueOrDefault(1, "algorithmType");

			// The copy settings read their own items from the same flat list.
			copySettings.Settings = value;

			if (value.TryGetValue("symbolsMap", out IList<SettingItem> symbolsSettings))
				SymbolsMapper.Settings = symbolsSettings;

			// The dependency array is replaced only when `relations` is present. Each nested
			// setting list becomes a new dependency owned by this bot, and entries of any other
			// shape are skipped.
			if (value.TryGetItemByName("relations", out var settingItem))
			{
				if (settingItem.Value is IList<SettingItem> relationsItems)
				{
					List<LocalCopyTradingDependency> deps = [];
					foreach (var item in relationsItems)
					{
						if (item.Value is IList<SettingItem> dependencySettings)
						{
							var dependency = new LocalCopyTradingDependency(this) { Settings = dependencySettings };
							deps.Add(dependency);
						}
					}

					Dependencies = deps.ToArray();
				}
			}
		}
	}
}
