/*
 * Keeps one backtest run's data in its own folder on disk: metadata, environment settings,
 * strategy settings, metrics and a snapshot, each as an XML file. One constructor rebuilds a
 * result from an existing folder. The other creates a fresh folder with a new id, writes the
 * starting files and attaches a live interaction whose callbacks feed state, metrics, logs and
 * final data back into this object. When the live run ends, ReplaceInteraction swaps in a
 * visualization interaction over the same folder. A logger for each result writes to a "logs"
 * subfolder and is disposed together with the interaction.
 */
using SimulationEnvironmentControls.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;

namespace BacktestOptimizePanel
{
    /// <summary>
    /// Responsible for load/save backtest results snapshot from/to 'BacktestResultsMap.Key/guid' dir
    /// </summary>
    internal sealed class BacktestResult : IDisposable
    {
        private const string FILE_NAME_METADATA = "metadata.xml";
        private const string FILE_NAME_BACKTESTING_ENVIRONMENT = "backtestingEnvironment.xml";
        private const string FILE_NAME_STRATEGY_SETTINGS = "strategySettings.xml";
        private const string FILE_NAME_METRICS = "metrics.xml";
        private readonly ILogger logger;
        public BacktestResultMetadata Metadata { get; private set; }
        public StrategyInfo StrategyInfo { get; }
        internal IList<SettingItem> StrategySettings { get; private set; }
        public BacktestingEnvironment backtestingEnvironment { get; private set; }
        public event Action<LoggerEvent> NewLog;
        public IEnumerable<LoggerEvent> Logs
        {
            get
            {
                try
                {
                    // Returns events from the moment the result was created up to one day past the
                    // current UTC time; any exception is logged and an empty sequence is returned
                    // instead.
                    if (logger != null) return logger.GetHistory(Metadata.Date, Core.Instance.TimeUtils.DateTimeUtcNow.AddDays(1));
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, loggingLevel: LoggingLevel.Medium);
                }
                return Array.Empty<LoggerEvent>();
            }
        }
        public event Action<BacktestResult, BacktestingState> StateChanged;
        public event Action ProgressUpdated;

        /// <summary>
        /// Root folder for every file of this result, set only by the constructors; the
        /// visualization interaction also passes it to the backtester connection as its data
        /// directory.
        /// </summary>
        internal readonly string folderToSave;

        public List<StrategyMetric> Metrics { get; private set; }

        public BacktestingState State
        {
            // Setting State writes it into Metadata and raises StateChanged, but nothing is
            // written to disk; SaveMetadata must run for the new state to persist.
            get => Metadata.State; private set
            {
                Metadata.State = value;
                StateChanged?.Invoke(this, Metadata.State);
            }
        }
        /// <summary>
        /// The parameterless constructor leaves backtestingEnvironment unset, so this property
        /// throws on such an instance.
        /// </summary>
        public IList<SettingItem> EnvironmentSettings => backtestingEnvironment.Settings;
        public BacktestingResultInteractionBase interaction { get; private set; }

        public BacktestResult()
        {
            // Metrics start as an empty list, so readers see no null before metrics are loaded or
            // reported.
            Metrics = new List<StrategyMetric>();
        }
        /// <summary>
        /// Use this ctior to load snaopshot
        /// </summary>
        /// <param name="pathToSavedData"></param>
        /// <exception cref="Exception"></exception>
        public BacktestResult(StrategyInfo strategyInfo, string pathToSavedData) : this()
        {
            folderToSave = pathToSavedData;
            backtestingEnvironment = new BacktestingEnvironment();
            StrategyInfo = strategyInfo;
            // The environment must exist before this call because LoadResult assigns its Settings;
            // LoadResult reads only the files that exist, so a folder without metadata.xml leaves
            // Metadata null and the next line throws.
            LoadResult(pathToSavedData);
            if (Metadata == null) throw new Exception("Backtest result metadata is empty");

            // The logger is named by the metadata id and writes under the result folder, so a
            // reloaded result reads the logs written during its run.
            logger = Core.Instance.Loggers.GetLogger(new LoggerConfig
            {
                LoggerName = Metadata.Id,
                OutputFolderPath = Path.Combine(folderToSave, "logs"),
                Scope = LoggerScope.PlatformAndWindow
            });
            interaction = new BacktestingResultVisualizationInteraction(this);
        }
        /// <summary>
        /// Use this ctor to create new backtest when user press on 'start'
        /// </summary>
        public BacktestResult(StrategyInfo strategyInfo, IList<SettingItem> strategySettings, BacktestingEnvironment backtestingEnvironment, BactestingIteractionOptions interactionOptions, ConsoleStartup.ConsoleStartupOptions existedConsoleProcessInfo) : this()
        {
            Metadata = new BacktestResultMetadata();

            // Any console startup options mark the run with the "Debug" comment, which is stored
            // in metadata.
            if (existedConsoleProcessInfo != null) Metadata.Comment = "Debug";

            StrategyInfo = strategyInfo;
            StrategySettings = strategySettings;
            this.backtestingEnvironment = backtestingEnvironment;
            Metadata.Version = StrategyInfo.Version;

            // The snapshot is built from the symbols and initial balance before any file is
            // written; it is saved to disk below and also handed to the interaction.
            var snapshot = this.backtestingEnvironment.SymbolItems.PrepareSnapshot(this.backtestingEnvironment.InitialBalance);

            // The path is SCRIPTS_DATA_PATH/Backtest results/<encoded strategy key>/<metadata id>.
            // The id is a new Guid, so each run gets a new folder, and BacktestResultsHolder.Laod
            // enumerates the same strategy folder to reload them.
            folderToSave = Path.Combine(Const.SCRIPTS_DATA_PATH, "Backtest results", StrategyInfo.Key.ToString().EncodeFilePathPart(), Metadata.Id);
            if (!Directory.Exists(folderToSave)) Directory.CreateDirectory(folderToSave);
            // The starting files are written now, so a run that never finishes can still be
            // reloaded from its metadata, environment and strategy settings.
            SaveMetadata();
            Serializer.SerializeXML(Path.Combine(folderToSave, FILE_NAME_BACKTESTING_ENVIRONMENT), new List<IXElementSerialization>(this.backtestingEnvironment.Settings));
            Serializer.SerializeXML(Path.Combine(folderToSave, FILE_NAME_STRATEGY_SETTINGS), new List<IXElementSerialization>(StrategySettings));
            SaveSnapshot(snapshot);

            logger = Core.Instance.Loggers.GetLogger(new LoggerConfig
            {
                LoggerName = Metadata.Id,
                OutputFolderPath = Path.Combine(folderToSave, "logs"),
                Scope = LoggerScope.PlatformAndWindow
            });

            // The callbacks route events back here: reported metrics replace the in-memory Metrics
            // list, state changes go through the State setter, and SetBacktestingResultData writes
            // the snapshot, metadata and metrics to disk.
            interaction = new BacktestingInteraction(this, interactionOptions, existedConsoleProcessInfo, snapshot)
            {
                ProgressUpdated = () => { ProgressUpdated?.Invoke(); },
                NewLog = NewInteraction_NewLog,
                MetricsUpdated = metrics => { Metrics = metrics; },
                SetBacktestingResultData = SetBacktestingResultData,
                SetBacktestingResultSate = obj => { State = obj; },
                //replace interaction testing - > visualization on test end
                ReplaceInteraction = () =>
                {
                    // StateChanged is raised again with the unchanged state, so listeners can pick
                    // up the new interaction.
                    interaction = new BacktestingResultVisualizationInteraction(this);
                    StateChanged?.Invoke(this, Metadata.State);
                },
            };
            // Ready is set after interaction is assigned, so StateChanged handlers can already
            // reach it.
            State = BacktestingState.Ready;
        }



        internal void RemoveFiles()
        {
            try
            {
                // Deletes the whole result folder, including logs, recursively; a failure is
                // logged rather than thrown.
                Directory.Delete(folderToSave, true);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, loggingLevel: LoggingLevel.Medium);
            }
        }

        private void LoadResult(string folderToSave)
        {
            {
                string path = Path.Combine(folderToSave, FILE_NAME_METADATA);
                // The factory always builds BacktestResultMetadata; the as-cast leaves Metadata
                // null if the file holds no elements.
                if (File.Exists(path)) Metadata = Serializer.DeserializeXML(path, out _, x => new BacktestResultMetadata()).FirstOrDefault() as BacktestResultMetadata;
            }
            {
                string path = Path.Combine(folderToSave, FILE_NAME_BACKTESTING_ENVIRONMENT);
                // A missing file keeps the earlier value: environment settings stay as a new
                // BacktestingEnvironment has them, StrategySettings stays null and Metrics stays
                // the empty list.
                if (File.Exists(path)) backtestingEnvironment.Settings = Serializer.DeserializeXML(path, out _, SettingItem.DesserrializationFabric).ConvertAll(x => (SettingItem)x);
            }
            {
                string path = Path.Combine(folderToSave, FILE_NAME_STRATEGY_SETTINGS);
                if (File.Exists(path)) StrategySettings = Serializer.DeserializeXML(path, out _, SettingItem.DesserrializationFabric).ConvertAll(x => (SettingItem)x);
            }
            {
                string path = Path.Combine(folderToSave, FILE_NAME_METRICS);
                if (File.Exists(path))
                {
                    var metricsHolder = (Serializer.DeserializeXML(path, out _, x => new MetricsHolder()).FirstOrDefault() as MetricsHolder);
                    if (metricsHolder != null) Metrics = metricsHolder.Metrics.ToList();
                }
            }
        }
        private void NewInteraction_NewLog(LoggerEvent strategyLog)
        {
            // Each event is written to this result's log files and passed on to NewLog subscribers
            // as a new LoggerEvent with the same date, text and type.
            logger.Log(strategyLog.Event, strategyLog.Date, strategyLog.Type);
            NewLog?.Invoke(new LoggerEvent { Date = strategyLog.Date, Event = strategyLog.Event, Type = strategyLog.Type });

        }
        private void SetBacktestingResultData(SnapshotData obj)
        {
            // Writes the snapshot, then the metadata with the current state, then the metrics last
            // reported through MetricsUpdated; metrics.xml is written only here, so a run that
            // never delivers final data has no metrics file.
            SaveSnapshot(obj);
            SaveMetadata();
            Serializer.SerializeXML(Path.Combine(folderToSave, FILE_NAME_METRICS), new List<IXElementSerialization> { new MetricsHolder(Metrics) });
        }

        private void SaveSnapshot(SnapshotData obj)
        {
            // The snapshot always goes to the fixed name "snapshot.xml", overwriting the one saved
            // at creation.
            Serializer.SerializeXML(Path.Combine(folderToSave, "snapshot.xml"), new List<IXElementSerialization> { obj }
            );
        }

        internal void SaveMetadata()
        {
            Serializer.SerializeXML(Path.Combine(folderToSave, FILE_NAME_METADATA), new List<IXElementSerialization> { Metadata });
        }

        public void Dispose()
        {
            // For the visualization interaction, Stop disconnects and removes its connection; the
            // logger is then disposed through a cast, so the object GetLogger returns must
            // implement IDisposable.
            interaction?.Stop();
            ((IDisposable)logger).Dispose();
        }
    }
}
