/*
 * Runs a parameter optimization by launching many non-interactive backtests. Each backtest gets
 * strategy settings rewritten from parameters chosen by an optimization algorithm, and each
 * finished backtest's target value is fed back to that algorithm. Start, or Laod followed by
 * TryToResumeInteruptedOptimization, builds the cancellation token, progress reporter and
 * algorithm, then runs OptimizationProcessLoop on the caller's thread. A semaphore caps how many
 * backtests run at once, and a reset event holds back new launches while paused. The finish
 * handler frees a slot per completed run and calls Stop once the algorithm is done and no run of
 * this optimization is still processing.
 */
namespace BacktestOptimizePanel
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;

    using EmulatorBasedHelper;
    using EmulatorBasedHelper.CustomRequests;
    using SimulationEnvironmentControls.Models;
    
    using TradingPlatform.BusinessLayer;

    internal sealed class OptimizationManager : ISaveOnClose, IDisposable
    {
        /// <summary>
        /// Assigned from outside this class; Pause, Resume, the finish handler and Stop (once an
        /// optimization id exists) all read it.
        /// </summary>
        public BacktestResultsHolder backtestResultsHolder;
        
        /// <summary>
        /// Written through State so every transition raises StateChanged.
        /// </summary>
        private OptimizationState state;
        private OptimizationTargetFunction optimizationTargetFunction;
        private OptimizationAlgorithmBase currentAlgorithm;
        private CancellationTokenSource cancellationTokenSource;
        private Progress<string> progress;
        /// <summary>
        /// Free backtest slots: the loop takes one before each launch, and the finish handler or
        /// Stop gives one back.
        /// </summary>
        private SemaphoreSlim semaphore;
        /// <summary>
        /// A new GUID per loop run, stamped on each backtest's metadata so Stop, Pause, Resume and
        /// the finish check pick out only this optimization's runs among all held results.
        /// </summary>
        private string currentOptimizeId;

        /// <summary>
        /// Backtest metadata id to the algorithm's parameter key, used to report a finished run's
        /// target value back to the algorithm.
        /// </summary>
        private readonly Dictionary<string, string> prametersMap;
        /// <summary>
        /// Set means running and reset means paused; the loop waits on it before each new launch.
        /// </summary>
        private readonly ManualResetEventSlim pauseResetEvent;

        /// <summary>
        /// Filled by Laod and consumed by TryToResumeInteruptedOptimization; Stop clears it.
        /// </summary>
        private DataToResumeOptimization? dataToResumeOptimization;
        /// <summary>
        /// The run description that Save persists, together with the algorithm's current settings.
        /// </summary>
        private DataToResumeOptimization? dataToSaveOptimization;
        
        public event Action<string> CurrentProgressUpdated;
        public event Action<OptimizationState> StateChanged;
        public event Action<string> OptimizationInterruptionError;

        public OptimizationState State
        {
            get
            {
                return this.state;
            }
            private set
            {
                this.state = value;
                this.StateChanged?.Invoke(this.state);
            }
        }

        public bool HasDataToResumeOptimization => this.dataToResumeOptimization != null;

        public OptimizationManager()
        {
            this.prametersMap = new Dictionary<string, string>();
            this.pauseResetEvent = new ManualResetEventSlim();
        }

        /// <summary>
        /// Only starts from Ready and otherwise returns silently; the call blocks until the launch
        /// loop exits.
        /// </summary>
        public void Start(BacktestingEnvironment backtestingEnvironment, StrategyInfo strategyInfo, IList<SettingItem> strategySettings, OptimizationSettings optimizationSettings, OptimizationValues optimizationValues, OptimizationTargetFunction optimizationTargetFunction)
        {
            if (this.State != OptimizationState.Ready)
            {
                return;
            }

            this.State = OptimizationState.Processing;
            this.CurrentProgressUpdated?.Invoke("Prepare data for optimization");

            this.dataToSaveOptimization = new DataToResumeOptimization(strategyInfo)
            {
                backtestingEnvironment = backtestingEnvironment,
                strategyInfo = strategyInfo,
                strategySettings = strategySettings,
                optimizationSettings = optimizationSettings,
                optimizationValues = optimizationValues,
                optimizationTargetFunction = optimizationTargetFunction,
            };

            this.cancellationTokenSource = new CancellationTokenSource();
            var token = this.cancellationTokenSource.Token;

            this.progress = new Progress<string>();
            this.progress.ProgressChanged += this.Progress_ProgressChanged;

            // The algorithm type comes from the selected metadata and is created through its
            // parameterless constructor.
            this.currentAlgorithm = Activator.CreateInstance(optimizationSettings.CurrentOptimizationAlgorithm.GetAlgorithmType()) as OptimizationAlgorithmBase;
            this.currentAlgorithm.Initialize(optimizationSettings.CurrentOptimizationAlgorithm, optimizationValues.Values, token, this.progress);

            // State stays Processing after this returns; only Stop, reached from the finish
            // handler or a caller, sets it back to Ready.
            this.OptimizationProcessLoop(backtestingEnvironment, strategyInfo, strategySettings, optimizationSettings, optimizationTargetFunction, token);
        }

        private void OptimizationProcessLoop(BacktestingEnvironment backtestingEnvironment, StrategyInfo strategyInfo, IList<SettingItem> srategySettings, OptimizationSettings optimizationSettings, OptimizationTargetFunction optimizationTargetFunction, CancellationToken token)
        {
            this.optimizationTargetFunction = optimizationTargetFunction;

            // A fresh id keeps a resumed run's backtests apart from those of earlier runs still
            // held in backtestResultsHolder.
            this.currentOptimizeId = Guid.NewGuid().ToString();
            // Set here so a pause left over from a previous run cannot block the first launch.
            this.pauseResetEvent.Set();
            // Example: DegreeOfParallelism 3 gives initial count 3, so a fourth launch waits until
            // one backtest finishes.
            this.semaphore = new SemaphoreSlim(optimizationSettings.DegreeOfParallelism);

            try
            {
                while (!this.currentAlgorithm.IsFinished(token))
                {
                    if (token.IsCancellationRequested)
                    {
                        return;
                    }

                    // If the token is cancelled while waiting, OperationCanceledException is
                    // thrown and the catch below logs it.
                    this.semaphore.Wait(token);

                    // Stop both cancels and releases a slot, so a wait that returns still needs
                    // this check.
                    if (token.IsCancellationRequested)
                    {
                        return;
                    }

                    // The slot is already held here, so a pause keeps it until Resume sets the
                    // event.
                    this.pauseResetEvent.Wait(token);

                    var paramters = this.currentAlgorithm.GetParamtersForTargetCalucation(token);

                    // Each backtest gets its own deep copy, so rewriting values never touches the
                    // base settings or other runs.
                    var settings = srategySettings.DeepCopy().ToList();
                    foreach (var item in paramters.Item2)
                    {
                        // Parameters whose names match no setting are skipped, and settings that
                        // are neither integer nor double are left unchanged.
                        var settingItem = settings.GetItemByName(item.Key);

                        if (settingItem == null)
                        {
                            continue;
                        }

                        if (settingItem is SettingItemInteger intItem)
                        {
                            // The cast truncates toward zero, so a proposed 14.7 becomes 14.
                            intItem.Value = (int)item.Value;
                        }
                        else if (settingItem is SettingItemDouble doubleItem)
                        {
                            doubleItem.Value = item.Value;
                        }
                    }

                    // Non-interactive at maximum history player speed, so runs proceed without
                    // user input.
                    var backtestResult = new BacktestResult(strategyInfo, settings, backtestingEnvironment, new BactestingIteractionOptions
                    {
                        IsInteractive = false,
                        Speed = new SetHistoryPlayerSpeedRequest()
                        {
                            HistoryPlayerSpeed = HistoryPlayerSpeed.Max,
                        },
                    }, null);

                    backtestResult.Metadata.OptimizationId = this.currentOptimizeId;

                    // The result is registered and mapped before the handler is attached and the
                    // run started, so the map entry exists whenever the finish handler runs.
                    this.backtestResultsHolder.AddResult(backtestResult);
                    this.prametersMap[backtestResult.Metadata.Id] = paramters.key;
                    backtestResult.StateChanged += this.BacktestResult_BacktestingFinished;

                    backtestResult.interaction.Start();
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Finished runs are scored and reported. A run entering Pausing or Resuming stops the
        /// whole optimization and raises OptimizationInterruptionError. Every other state is
        /// ignored.
        /// </summary>
        private void BacktestResult_BacktestingFinished(BacktestResult backtestResult, BacktestingState state)
        {
            if (state == BacktestingState.Finished)
            {
                // Released first, so the loop can launch the next backtest while this one is
                // scored.
                this.semaphore.Release();

                backtestResult.StateChanged -= this.BacktestResult_BacktestingFinished;

                // Needs AvailableTargets to contain every target item key, since CalculateTarget
                // indexes it directly.
                backtestResult.Metadata.TargetFunctionValue = this.optimizationTargetFunction.CalculateTarget(backtestResult);

                backtestResult.interaction.Stop();
                backtestResult.SaveMetadata();

                if (this.prametersMap.TryGetValue(backtestResult.Metadata.Id, out var parameter))
                {
                    this.currentAlgorithm.SetTargetValue(parameter, backtestResult.Metadata.TargetFunctionValue);
                }

                // CancellationToken.None is used because Stop may already have cancelled and
                // disposed the token source. The optimization ends only when the algorithm is
                // finished and none of this id's runs is still Processing.
                if (this.currentAlgorithm.IsFinished(CancellationToken.None) && !this.backtestResultsHolder.Results.Any(x => x.Metadata.OptimizationId == this.currentOptimizeId && x.State == BacktestingState.Processing))
                {
                    this.Stop();
                }

                return;
            }

            if (state != BacktestingState.Pausing && state != BacktestingState.Resuming)
            {
                return;
            }

            this.Stop();

            this.OptimizationInterruptionError?.Invoke($"Optimization will be stopped, because one of backtesting processes have been interrupted. Backtesting process id: {backtestResult.Metadata.Id}");
        }

        /// <summary>
        /// Returns at once when already Ready. Otherwise it cancels the token, wakes the loop,
        /// detaches and stops this optimization's runs, drops the progress reporter, clears resume
        /// data and returns to Ready.
        /// </summary>
        public void Stop()
        {
            if (this.State == OptimizationState.Ready)
            {
                return;
            }

            this.CurrentProgressUpdated?.Invoke("Stop optimization...");

            if (this.cancellationTokenSource != null)
            {
                this.cancellationTokenSource.Cancel();
                this.cancellationTokenSource.Dispose();
                this.cancellationTokenSource = null;
            }

            // Wakes a loop blocked in the semaphore wait so it can observe cancellation.
            this.semaphore?.Release();

            if (!string.IsNullOrEmpty(this.currentOptimizeId))
            {
                foreach (var backtest in this.backtestResultsHolder.Results.Where(x => x.Metadata.OptimizationId == this.currentOptimizeId).ToArray())
                {
                    // Detached before stopping, so state changes raised while stopping do not
                    // reach the finish handler.
                    backtest.StateChanged -= this.BacktestResult_BacktestingFinished;
                    backtest.interaction.Stop();
                }
            }

            if (this.progress != null)
            {
                this.progress.ProgressChanged -= this.Progress_ProgressChanged;
                this.progress = null;
            }

            // After this HasDataToResumeOptimization is false until Laod runs again.
            this.dataToResumeOptimization = null;

            this.State = OptimizationState.Ready;
            this.CurrentProgressUpdated?.Invoke(string.Empty);
        }

        /// <summary>
        /// Only acts from Processing: resetting the event stops new launches, and running backtests
        /// of this id are switched to paused playback.
        /// </summary>
        public void Pause()
        {
            if (this.State != OptimizationState.Processing)
            {
                return;
            }

            this.State = OptimizationState.Paused;

            this.pauseResetEvent.Reset();

            foreach (var backtest in this.backtestResultsHolder.Results.Where(x => x.Metadata.OptimizationId == this.currentOptimizeId).ToArray())
            {
                backtest.interaction.ChangeSpeed(new SetHistoryPlayerSpeedRequest()
                {
                    HistoryPlayerSpeed = HistoryPlayerSpeed.Pause,
                });
            }
        }

        /// <summary>
        /// Mirror of Pause: only acts from Paused, lets the loop launch again and returns this id's
        /// backtests to maximum speed.
        /// </summary>
        public void Resume()
        {
            if (this.State != OptimizationState.Paused)
            {
                return;
            }

            this.State = OptimizationState.Processing;

            this.pauseResetEvent.Set();

            foreach (var backtest in this.backtestResultsHolder.Results.Where(x => x.Metadata.OptimizationId == this.currentOptimizeId).ToArray())
            {
                backtest.interaction.ChangeSpeed(new SetHistoryPlayerSpeedRequest()
                {
                    HistoryPlayerSpeed = HistoryPlayerSpeed.Max,
                });
            }
        }

        private void Progress_ProgressChanged(object sender, string e)
        {
            this.CurrentProgressUpdated?.Invoke(e);
        }

        /// <summary>
        /// Stop runs first, so a save always ends the current optimization. Stop leaves
        /// currentAlgorithm set, so its settings are still readable. Failures are logged, not
        /// thrown.
        /// </summary>
        public void Save()
        {
            if (this.State == OptimizationState.Ready)
            {
                return;
            }

            this.Stop();

            if (this.currentAlgorithm == null)
            {
                return;
            }

            try
            {
                this.dataToSaveOptimization.algorithmStateSettings = this.currentAlgorithm.Settings;
                this.dataToSaveOptimization.Save();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// State is Processing while loading. On success it stays Processing, which keeps Start
        /// from running until the resumed optimization ends. On failure the data is dropped and the
        /// state returns to Ready.
        /// </summary>
        public void Laod(StrategyInfo strategyInfo)
        {
            if (this.State != OptimizationState.Ready)
            {
                return;
            }

            try
            {
                this.State = OptimizationState.Processing;
                this.CurrentProgressUpdated?.Invoke("Load data for resume optimization");

                this.dataToResumeOptimization = new DataToResumeOptimization(strategyInfo);
                this.dataToResumeOptimization.Load();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
                this.dataToResumeOptimization = null;
                this.State = OptimizationState.Ready;
            }
        }

        /// <summary>
        /// Does nothing without loaded data and does not check State, so it is meant to follow a
        /// successful Laod.
        /// </summary>
        public void TryToResumeInteruptedOptimization()
        {
            if (this.dataToResumeOptimization == null)
            {
                return;
            }

            // A later Save then writes back to the same data that was loaded.
            this.dataToSaveOptimization = this.dataToResumeOptimization;

            // Polls once a second, refreshing symbols until no symbol in the environment is still
            // in the Fake state. Example: fake symbols on two distinct connections report "2
            // connections remaining".
            while (true)
            {
                var connectionsDependencies = this.dataToResumeOptimization.backtestingEnvironment.SymbolItems
                    .Where(x => x.Symbol != null)
                    .Where(x => x.Symbol.State == BusinessObjectState.Fake)
                    .Select(x => x.Symbol.Connection)
                    .Distinct()
                    .ToArray();

                if (!connectionsDependencies.Any())
                {
                    break;
                }

                this.CurrentProgressUpdated?.Invoke($"Wait symbols loading. {connectionsDependencies.Count()} connections remaining");
                this.dataToResumeOptimization.backtestingEnvironment.RefreshSymbols();
                Thread.Sleep(TimeSpan.FromSeconds(1));
            }

            this.CurrentProgressUpdated?.Invoke("Prepare data for optimization");


            // AvailableTargets is not part of the stored settings, so it has to be rebuilt before
            // any finished run can be scored.
            this.dataToResumeOptimization.optimizationTargetFunction.UpdateAvailableTargets(this.dataToResumeOptimization.strategyInfo);

            this.cancellationTokenSource = new CancellationTokenSource();
            var token = this.cancellationTokenSource.Token;

            this.progress = new Progress<string>();
            this.progress.ProgressChanged += this.Progress_ProgressChanged;

            this.currentAlgorithm = Activator.CreateInstance(dataToResumeOptimization.optimizationSettings.CurrentOptimizationAlgorithm.GetAlgorithmType()) as OptimizationAlgorithmBase;
            this.currentAlgorithm.Initialize(dataToResumeOptimization.optimizationSettings.CurrentOptimizationAlgorithm, dataToResumeOptimization.optimizationValues.Values, token, this.progress);

            // Applied after Initialize, so the saved algorithm state replaces the freshly
            // initialized one.
            this.currentAlgorithm.Settings = this.dataToResumeOptimization.algorithmStateSettings;

            this.OptimizationProcessLoop(dataToResumeOptimization.backtestingEnvironment, dataToResumeOptimization.strategyInfo, dataToResumeOptimization.strategySettings, dataToResumeOptimization.optimizationSettings, dataToResumeOptimization.optimizationTargetFunction, token);
        }

        public void Dispose()
        {
            
        }
    }
    
    public sealed class OptimizationParametrValue
    {
        public string Key { get; set; }
        public double Value { get; set; }
    }
}
