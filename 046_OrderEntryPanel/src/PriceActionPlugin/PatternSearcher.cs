/*
 * Runs each selected pattern on each selected instrument in turn, one at a time. Each result goes
 * to OnNewPattern, and the run drives a progress bar and an "n/total" label on the bound HTML
 * view. Start runs the loop and awaits each CalculateProbability, while progress events from the
 * running pattern go through UpdateProgress, which adds them to the total of finished runs. Stop
 * and Dispose cancel the shared CancellationTokenSource, which Start replaces with a fresh one at
 * the beginning of each run. OnFinish is raised at the end of every run, whether it completed, was
 * cancelled or failed.
 */
using PriceActionPlugin.Controllers;
using PriceActionPlugin.Patterns;
using System;
using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace PriceActionPlugin
{
    /// <summary>
    /// Class for execution and controling process of patterns
    /// </summary>
    internal class PatternSearcher
    {
        /// <summary>
        /// Element ids in the bound view for the progress bar and the scanning counter label.
        /// </summary>
        private const string ID_PROGRESS = "progress";
        private const string ID_SCANING_PROGRESS = "scaningProgress";
        private LabelViewController scaningProgressLabel;

        private ProgressViewController progressViewController;
        private CancellationTokenSource cancellationTokenSource;

        /// <summary>
        /// True for the duration of Start; volatile so reads through IsWorking see the latest
        /// value.
        /// </summary>
        private volatile bool isWorking;
        /// <summary>
        /// Filed prevent get fake 100% progress with multiple items
        /// </summary>
        private volatile int currentProgress;
        /// <summary>
        /// Percent of the pattern currently running, 0 to 100, added to currentProgress for
        /// display.
        /// </summary>
        private volatile int currentInstrumentProgress;

        public bool IsWorking => isWorking;

        public event EventHandler<PatternResult> OnNewPattern;
        public event EventHandler OnFinish;
        

        public PatternSearcher(IHtmlBindable BindedObject)
        {
            progressViewController = new ProgressViewController(BindedObject, ID_PROGRESS);
            scaningProgressLabel = new LabelViewController(BindedObject, ID_SCANING_PROGRESS);
            cancellationTokenSource = new CancellationTokenSource();
            // Empty handlers keep both events non-null, so Start can invoke them without a null
            // check.
            OnNewPattern += (_, __) => { return; };
            OnFinish += (_, __) => { return; };

        }

        public void Initialize()
        {
            progressViewController.Initialize();
            scaningProgressLabel.Initialize();
            // Clears the bar and label to their idle state.
            ReseState();
        }
        
        public void Populate()
        {
            progressViewController.Populate();
            scaningProgressLabel.Populate();
        }

        public void Dispose()
        {
            progressViewController.Dispose();
            scaningProgressLabel.Dispose();
            // Cancels the token of any run still in progress when the searcher is disposed.
            if(!cancellationTokenSource.IsCancellationRequested)
                cancellationTokenSource.Cancel();
        }

        /// <summary>
        /// Because this is async void, the caller cannot await it and learns of completion only
        /// through OnFinish; exceptions are caught inside.
        /// </summary>
        public async void Start(List<Symbol> instruments, List<AbstractPattern> patterns)
        {
            isWorking = true;
            // A fresh source is needed because a previous Stop leaves the old one cancelled.
            ResetToken();
            currentProgress = 0;
            currentInstrumentProgress = 0;
            try
            {
                progressViewController.Reset();
                // Each pattern run counts for 100 units, e.g. 3 instruments and 2 patterns give a
                // maximum of 600.
                progressViewController.MaxValue = patterns.Count * instruments.Count * 100;
                for (int instrumentIndex = 0; instrumentIndex < instruments.Count; instrumentIndex++)
                {
                    scaningProgressLabel.Text = $"{instrumentIndex + 1}/{instruments.Count}";
                    var instrument = instruments[instrumentIndex];
                    foreach (var pattern in patterns)
                    {
                        pattern.OnProgressChanged += UpdateProgress;
                        var task = await pattern.CalculateProbability(instrument, cancellationTokenSource.Token);
                        OnNewPattern(this, task);
                        // 100 is added per finished pattern, matching the maximum of 100 per pattern.
                        currentProgress += 100;
                        // Ends the run between patterns after Stop, even when the pattern itself
                        // returned without throwing.
                        cancellationTokenSource.Token.ThrowIfCancellationRequested();
                    }
                }
            }
            catch (OperationCanceledException _) //When operation canceled by user:
            {
                cancellationTokenSource.Dispose();
                // A user cancel clears the bar and label rather than leaving partial progress
                // shown.
                ReseState();
            }
            catch (Exception ex)
            {
                // Any other failure is logged and the run ends; OnFinish still fires from finally.
                Core.Instance.Loggers.Log(ex);
            }
            finally //When pattern search finished
            {
                isWorking = false;
                // Detaches UpdateProgress so a pattern reused later does not report into this
                // searcher's totals.
                patterns.ForEach(p => p.OnProgressChanged -= UpdateProgress);
                OnFinish(this, new EventArgs());

            }
        }
        public void Stop()
        {
            // Only signals the token; Start notices it at its next check and then ends through its
            // cancel branch.
            cancellationTokenSource.Cancel();
        }

        private void ResetToken()
        {
            cancellationTokenSource.Dispose();
            cancellationTokenSource = new CancellationTokenSource();
        }

        private void ReseState()
        {
            progressViewController.Reset();
            scaningProgressLabel.Text = string.Empty;
        }

        /// <summary>
        /// Help method for update Progress
        /// </summary>
        void UpdateProgress(int progress)
        {
            // E.g. with 100 already done and the running pattern at 40 percent, the bar shows 140.
            currentInstrumentProgress = progress;
            // Shown value is the finished pattern runs plus the running pattern's percent.
            progressViewController.CurrentValue = currentProgress + currentInstrumentProgress;
        }
    }
}
