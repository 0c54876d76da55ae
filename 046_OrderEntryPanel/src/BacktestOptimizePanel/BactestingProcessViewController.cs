/*
 * Drives the backtest progress panel for one BacktestResult. It creates child controllers for the
 * progress bar, the three date labels, the speed slider and the visualize, pause, step and stop
 * buttons, and keeps them in line with the result's state and progress. Assigning
 * CurrentBacktestResult moves the ProgressUpdated and StateChanged subscriptions to the new result
 * and refreshes every control. Each StateChanged rebuilds the whole panel, while ProgressUpdated
 * only rewrites the bar and the current-date label. The two static converters translate between
 * slider positions and player speed requests, and the buttons forward to the result's interaction
 * object. OnInitialize must run before the property is set or the panel is populated, because both
 * touch the child controllers.
 */
using EmulatorBasedHelper;
using EmulatorBasedHelper.CustomRequests;
using System;
using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BacktestOptimizePanel
{
    internal sealed class BactestingProcessViewController : ViewController
    {
        #region Properties

        #region Константы

        /// <summary>
        /// CSS class put on the progress bar while the run is paused, in step mode, in error, or in
        /// any state other than Processing and Finished. UpdateProgressBarClasses never leaves both
        /// this class and the finished class on the bar at once.
        /// </summary>
        private const string CSS_CLASS_NAME_PAUSED = "paused";
        private const string CSS_CLASS_NAME_FINISHED = "finished";

        #endregion

        #region Поля

        /// <summary>
        /// Result currently shown. Change it only through CurrentBacktestResult so that the event
        /// subscriptions follow it.
        /// </summary>
        private BacktestResult currentBacktestResult;
        private ButtonViewController visualizeButtonViewController;
        private ProgressBarViewController progressBarViewController;
        private LabelViewController fromLabelViewController;
        private LabelViewController toLabelViewController;
        private LabelViewController lastQuoteLabelViewController;
        private SliderViewController sliderViewController;
        private ButtonViewController pauseButtonController;
        private ButtonViewController stepButtonController;
        private ButtonViewController stopButtonViewController;

        #endregion

        public BacktestResult CurrentBacktestResult
        {
            get => currentBacktestResult;
            // Reassigning the same instance returns early, so handlers are never attached twice.
            // For a new value, the old result's handlers are detached first and the panel is
            // refreshed from the new value; null hides the progress panel and disables the
            // controls. Only then are the new result's handlers attached.
            set
            {
                if (currentBacktestResult == value)
                    return;

                if (currentBacktestResult != null)
                {
                    currentBacktestResult.ProgressUpdated -= CurrentBacktestResult_ProgressUpdated;
                    currentBacktestResult.StateChanged -= CurrentBacktestResult_StateChanged;
                }
                currentBacktestResult = value;
                UpdateControlsByCurrentBacktestResult();
                if (currentBacktestResult != null)
                {
                    currentBacktestResult.StateChanged += CurrentBacktestResult_StateChanged;
                    currentBacktestResult.ProgressUpdated += CurrentBacktestResult_ProgressUpdated;
                }
            }
        }

        #endregion

        #region Constructors

        public BactestingProcessViewController(IHtmlBindable bindedObject) : base(bindedObject, string.Empty)
        {

        }

        #endregion

        #region Methods

        /// <summary>
        /// Detaches from the current result before disposing the children, so later progress or
        /// state events no longer call into them. Each child is disposed and then has its click or
        /// value handler removed.
        /// </summary>
        public override void Dispose()
        {
            if (currentBacktestResult != null)
            {
                currentBacktestResult.ProgressUpdated -= CurrentBacktestResult_ProgressUpdated;
                currentBacktestResult.StateChanged -= CurrentBacktestResult_StateChanged;
            }
            progressBarViewController.Dispose();
            fromLabelViewController.Dispose();
            toLabelViewController.Dispose();
            lastQuoteLabelViewController.Dispose();
            visualizeButtonViewController.Dispose();
            visualizeButtonViewController.Click -= VisualizeButtonViewController_Click;
            sliderViewController.Dispose();
            sliderViewController.ValueChanged -= SliderViewController_ValueChanged;
            pauseButtonController.Dispose();
            pauseButtonController.Click -= PauseButtonController_Click;
            stepButtonController.Dispose();
            stepButtonController.Click -= StepButtonController_Click;
            stopButtonViewController.Dispose();
            stopButtonViewController.Click -= StopButtonViewController_Click;
            base.Dispose();
        }

        #region Внутренняя инициализация

        /// <summary>
        /// Creates each child controller bound to its HTML element id and initializes it. The
        /// handlers attached here are removed again in Dispose.
        /// </summary>
        protected override void OnInitialize()
        {
            base.OnInitialize();
            progressBarViewController = new ProgressBarViewController(BindedObject, "history_play_progress");
            progressBarViewController.Initialize();

            fromLabelViewController = new LabelViewController(BindedObject, "fromDateTimeProgressLabel");
            fromLabelViewController.Initialize();

            toLabelViewController = new LabelViewController(BindedObject, "toDateTimeProgressLabel");
            toLabelViewController.Initialize();

            lastQuoteLabelViewController = new LabelViewController(BindedObject, "currentDateTimeProgressLabel");
            lastQuoteLabelViewController.Initialize();

            visualizeButtonViewController = new ButtonViewController(BindedObject, "visualize");
            visualizeButtonViewController.Initialize();
            visualizeButtonViewController.Click += VisualizeButtonViewController_Click;

            sliderViewController = new SliderViewController(BindedObject, "selected_backtest_result_speed_selector", "backtest_process_holder");
            sliderViewController.Initialize();
            // The slider is given six steps. Its CurrentStep values are translated by
            // ConvertStepToPlayerSpeed: 0 is step mode, and 1 to 6 are delayed autoplay with
            // shrinking delays.
            sliderViewController.StepsCount = 6;
            sliderViewController.ValueChanged += SliderViewController_ValueChanged;

            pauseButtonController = new ButtonViewController(BindedObject, "pause_backtest");
            pauseButtonController.Initialize();
            pauseButtonController.Click += PauseButtonController_Click;

            stepButtonController = new ButtonViewController(BindedObject, "step");
            stepButtonController.Initialize();
            stepButtonController.Click += StepButtonController_Click;

            stopButtonViewController = new ButtonViewController(BindedObject, "stop_backtest");
            stopButtonViewController.Initialize();
            stopButtonViewController.Click += StopButtonViewController_Click;
        }

        /// <summary>
        /// The children are populated first and the current result is applied last, so the enabled
        /// states and texts set by UpdateControlsByCurrentBacktestResult are written after each
        /// child has populated.
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();

            progressBarViewController.Populate();
            fromLabelViewController.Populate();
            toLabelViewController.Populate();
            lastQuoteLabelViewController.Populate();
            visualizeButtonViewController.Populate();
            sliderViewController.Populate();
            pauseButtonController.Populate();
            stepButtonController.Populate();
            stopButtonViewController.Populate();

            UpdateControlsByCurrentBacktestResult();
        }

        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();
            BindedObject.UpdateHtml("backtest_process_holder", Visible ? HtmlAction.Show : HtmlAction.Hide);
        }

        #endregion

        /// <summary>
        /// Recomputes every control from the current result. Without a result or an interaction,
        /// everything is disabled and the progress panel is hidden. Otherwise the panel is shown
        /// and the from/to labels are set from the environment's UTC bounds, converted to the
        /// selected time zone. Progress and bar classes are then refreshed, and the button states
        /// follow the interaction options.
        /// </summary>
        private void UpdateControlsByCurrentBacktestResult()
        {
            if (currentBacktestResult == null || currentBacktestResult.interaction == null)
            {

                sliderViewController.Enabled = false;
                stepButtonController.Enabled = false;
                pauseButtonController.Enabled = false;
                stopButtonViewController.Enabled = false;
                visualizeButtonViewController.Enabled = false;
                BindedObject.UpdateHtml("progressPanel", HtmlAction.Hide);
                return;
            }

            BindedObject.UpdateHtml("progressPanel", HtmlAction.Show);
            visualizeButtonViewController.Enabled = true;
            this.fromLabelViewController.Text = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(currentBacktestResult.backtestingEnvironment.From));
            this.toLabelViewController.Text = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(currentBacktestResult.backtestingEnvironment.To));
            // Reuses the progress handler to fill the bar and the current-date label at once,
            // instead of waiting for the next ProgressUpdated event.
            CurrentBacktestResult_ProgressUpdated();
            UpdateProgressBarClasses();

            if (currentBacktestResult.interaction.bactestingIteractionOptions == null)
            {
                sliderViewController.Enabled = false;
                stepButtonController.Enabled = false;
                pauseButtonController.Enabled = false;
                stopButtonViewController.Enabled = false;
                // Значит бэктестирование уже было закончено к тому модменту, как нам его сунули
                return;
            }

            // The slider and the pause button are usable only for interactive runs. The slider
            // position is synced from the current speed request.
            sliderViewController.Enabled = currentBacktestResult.interaction.bactestingIteractionOptions.IsInteractive;
            sliderViewController.CurrentStep = ConvertPlayerSpeedToStep(currentBacktestResult.interaction.bactestingIteractionOptions.Speed);
            // Step is offered only when the run is interactive, still Processing and set to step
            // speed. For example, an interactive Processing run at a 150 ms delay leaves it
            // disabled.
            stepButtonController.Enabled = (currentBacktestResult.interaction.bactestingIteractionOptions.IsInteractive &&
                currentBacktestResult.State == BacktestingState.Processing &&
                currentBacktestResult.interaction.bactestingIteractionOptions.Speed.HistoryPlayerSpeed == EmulatorBasedHelper.HistoryPlayerSpeed.Step);
            pauseButtonController.Enabled = currentBacktestResult.interaction.bactestingIteractionOptions.IsInteractive;
            // Stop stays enabled after Finished as well as during Processing. Error and any other
            // state disable it.
            stopButtonViewController.Enabled = currentBacktestResult.State == BacktestingState.Processing || currentBacktestResult.State == BacktestingState.Finished;
        }

        /// <summary>
        /// Sets the progress bar's look from the state. A Processing run not in step mode clears
        /// both classes, and Finished shows finished. Everything else, including Processing in step
        /// mode and Error, shows paused. The interaction options are read only when the state is
        /// Processing, so the interaction and its options must be non-null in that case.
        /// </summary>
        private void UpdateProgressBarClasses()
        {
            switch (currentBacktestResult.State)
            {
                case BacktestingState.Processing when currentBacktestResult.interaction.bactestingIteractionOptions.Speed.HistoryPlayerSpeed != HistoryPlayerSpeed.Step:
                    progressBarViewController.RemoveClass(CSS_CLASS_NAME_PAUSED);
                    progressBarViewController.RemoveClass(CSS_CLASS_NAME_FINISHED);
                    break;
                case BacktestingState.Finished:
                    progressBarViewController.AddClass(CSS_CLASS_NAME_FINISHED);
                    progressBarViewController.RemoveClass(CSS_CLASS_NAME_PAUSED);
                    break;
                case BacktestingState.Error:
                default:
                    progressBarViewController.AddClass(CSS_CLASS_NAME_PAUSED);
                    progressBarViewController.RemoveClass(CSS_CLASS_NAME_FINISHED);
                    break;
            }
        }

        #region Привзяки к событиям вью контроллера

        /// <summary>
        /// Opens the context menu plugin with the interaction's visualization menu, anchored at the
        /// button's center. For example, bounds X=100, Y=40, Width=80, Height=20 give the point
        /// (140, 50); integer division drops odd halves. Does nothing without a result.
        /// </summary>
        private void VisualizeButtonViewController_Click(object sender, EventArgs e)
        {
            if (CurrentBacktestResult == null)
                return;

            var rectangle = visualizeButtonViewController.Bounds;
            var point = new System.Drawing.Point(rectangle.X + rectangle.Width / 2, rectangle.Y + rectangle.Height / 2);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "ContextMenuPlugin",
                Parameters = new PluginParameters()
                    .Add("PARAMETER", CurrentBacktestResult.interaction.GetVisualizationMenu())
                    .Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.BottomLeft)
                    .Add("POSITION", point)
            });
        }

        /// <summary>
        /// Sends the speed for the new slider position to the interaction. It then recomputes
        /// whether Step is allowed and which bar class applies, since moving to or from position 0
        /// switches step mode on or off.
        /// </summary>
        private void SliderViewController_ValueChanged(ViewController viewController)
        {
            CurrentBacktestResult?.interaction?.ChangeSpeed(ConvertStepToPlayerSpeed(this.sliderViewController.CurrentStep));
            stepButtonController.Enabled = (currentBacktestResult.interaction.bactestingIteractionOptions.IsInteractive &&
                currentBacktestResult.State == BacktestingState.Processing &&
                currentBacktestResult.interaction.bactestingIteractionOptions.Speed.HistoryPlayerSpeed == HistoryPlayerSpeed.Step);
            UpdateProgressBarClasses();
        }

        private void PauseButtonController_Click(object sender, EventArgs e)
        {
            // Pausing is expressed as moving the slider to position 0, which maps to step mode.
            // The check skips the assignment when the slider is already there.
            if (sliderViewController.CurrentStep != 0)
                sliderViewController.CurrentStep = 0;
        }

        private void StepButtonController_Click(object sender, EventArgs e)
        {
            // Advances one step through the interaction; does nothing when there is no result or
            // no interaction.
            CurrentBacktestResult?.interaction?.MakeStep();
        }

        private void StopButtonViewController_Click(object sender, EventArgs e)
        {
            // Stops through the interaction; does nothing when there is no result or no
            // interaction.
            CurrentBacktestResult?.interaction?.Stop();
        }

        #endregion

        #region Привязки к событиям бэк теста

        /// <summary>
        /// Copies the interaction's progress percent and current date into the bar and the
        /// current-date label, with the date converted from UTC to the selected time zone. Runs on
        /// each ProgressUpdated event and once in each full refresh.
        /// </summary>
        private void CurrentBacktestResult_ProgressUpdated()
        {
            progressBarViewController.ProgressPrecent = currentBacktestResult.interaction.CurrentProgressValuePercent;
            lastQuoteLabelViewController.Text = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(currentBacktestResult.interaction.CurrentProgressValueDate));
        }

        /// <summary>
        /// Ignores the event arguments and rebuilds the whole panel from currentBacktestResult.
        /// </summary>
        private void CurrentBacktestResult_StateChanged(BacktestResult arg1, BacktestingState arg2)
        {
            UpdateControlsByCurrentBacktestResult();
        }

        #endregion

        #endregion
        #region Static

        /// <summary>
        /// Maps a speed request to a slider position. Step is 0, and delays of 500, 300, 150, 50
        /// and 10 ms are 1 to 5. Any other delay, including the 1 ms sent for position 6, is 6.
        /// FullAutoPlay is 7, and unknown modes fall back to 0. Delays are matched exactly as
        /// doubles, so 149 ms gives 6, not 3.
        /// </summary>
        internal static ulong ConvertPlayerSpeedToStep(SetHistoryPlayerSpeedRequest speedRequest)
        {
            switch (speedRequest.HistoryPlayerSpeed)
            {
                case HistoryPlayerSpeed.Step:
                    return 0;

                case HistoryPlayerSpeed.DelayedAutoPlay:
                    switch (speedRequest.Delay.TotalMilliseconds)
                    {
                        case 500d:
                            return 1;

                        case 300d:
                            return 2;

                        case 150d:
                            return 3;

                        case 50d:
                            return 4;

                        case 10d:
                            return 5;

                        default:
                            return 6;
                    }

                case HistoryPlayerSpeed.FullAutoPlay:
                    return 7;

                default:
                    return 0;
            }
        }

        /// <summary>
        /// Converts slider positions 1 to 6, each into a DelayedAutoPlay request with a fixed
        /// delay. Position 0 and every value above 6 produce a Step request without setting Delay.
        /// </summary>
        internal static SetHistoryPlayerSpeedRequest ConvertStepToPlayerSpeed(ulong step)
        {
            switch (step)
            {
                case 1: return new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.DelayedAutoPlay, Delay = TimeSpan.FromMilliseconds(500) };
                case 2: return new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.DelayedAutoPlay, Delay = TimeSpan.FromMilliseconds(300) };
                case 3: return new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.DelayedAutoPlay, Delay = TimeSpan.FromMilliseconds(150) };
                case 4: return new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.DelayedAutoPlay, Delay = TimeSpan.FromMilliseconds(50) };
                case 5: return new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.DelayedAutoPlay, Delay = TimeSpan.FromMilliseconds(10) };
                case 6: return new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.DelayedAutoPlay, Delay = TimeSpan.FromMilliseconds(1) };
                default: return new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Step };
            }
        }

        #endregion
    }
}
