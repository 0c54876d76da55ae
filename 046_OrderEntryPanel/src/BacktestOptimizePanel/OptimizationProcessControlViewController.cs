/*
 * Shows the start, stop, pause and resume buttons of an optimization run according to the attached
 * OptimizationManager's state, and turns their clicks into actions. Start only raises the Start
 * event, leaving the owner to begin the run, while stop, pause and resume call the manager
 * directly. Assigning OptimizationManager moves the StateChanged subscription and repopulates the
 * controller. State changes are applied only while the controller is visible: becoming visible
 * reapplies the manager's current state, and hiding it hides all four buttons.
 */
using System;
using System.Reflection.Metadata;
using System.Runtime.CompilerServices;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BacktestOptimizePanel
{
    internal sealed class OptimizationProcessControlViewController : ViewController
    {
        #region Properties

        private OptimizationManager optimizationManager;

        private ButtonViewController startButtonViewController;
        private ButtonViewController stopButtonViewController;
        private ButtonViewController pauseButtonViewController;
        private ButtonViewController resumeButtonViewController;

        /// <summary>
        /// Raised by the start button; nothing happens if no handler is attached.
        /// </summary>
        public event Action Start;

        public OptimizationManager OptimizationManager
        {
            get => optimizationManager;
            // There is no equality check: assigning the same manager detaches and reattaches its
            // handler, leaving one subscription, and still repopulates. Assigning null simply
            // detaches.
            set
            {
                if (optimizationManager != null)
                {
                    optimizationManager.StateChanged -= OptimizationManager_StateChanged;
                }
                optimizationManager = value;
                if (optimizationManager != null)
                {
                    optimizationManager.StateChanged += OptimizationManager_StateChanged;
                }
                Populate();
            }
        }

        #endregion

        #region Constructors

        public OptimizationProcessControlViewController(IHtmlBindable bindedObject) : base(bindedObject, string.Empty)
        {
        }

        #endregion

        #region Methods

        protected override void OnInitialize()
        {
            base.OnInitialize();
            startButtonViewController = new ButtonViewController(BindedObject, "start_optimization");
            startButtonViewController.Initialize();
            startButtonViewController.Click += StartButtonViewController_Click;

            stopButtonViewController = new ButtonViewController(BindedObject, "stop_optimization");
            stopButtonViewController.Initialize();
            stopButtonViewController.Click += StopButtonViewController_Click;

            pauseButtonViewController = new ButtonViewController(BindedObject, "pause_optimization");
            pauseButtonViewController.Initialize();
            pauseButtonViewController.Click += PauseButtonViewController_Click;

            resumeButtonViewController = new ButtonViewController(BindedObject, "resume_optimization");
            resumeButtonViewController.Initialize();
            resumeButtonViewController.Click += ResumeButtonViewController_Click;
        }

        /// <summary>
        /// The buttons are populated before the state is applied, so the visibility chosen by
        /// UpdateOptimizationState is the last write. That step is skipped while hidden or when no
        /// manager is attached.
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();
            startButtonViewController.Populate();
            stopButtonViewController.Populate();
            pauseButtonViewController.Populate();
            resumeButtonViewController.Populate();
            if (Visible && this.OptimizationManager != null)
            {
                UpdateOptimizationState(this.OptimizationManager.State);
            }
        }

        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();

            // While visible, button visibility comes from the manager's state. With no manager,
            // the buttons keep whatever visibility they had.
            if (Visible)
            {
                if (this.OptimizationManager != null)
                {
                    UpdateOptimizationState(this.OptimizationManager.State);
                }
            }
            else
            {
                startButtonViewController.Visible = false;
                stopButtonViewController.Visible = false;
                pauseButtonViewController.Visible = false;
                resumeButtonViewController.Visible = false;
            }
        }

        public override void Dispose()
        {
            // Clearing the manager first detaches its handler and repopulates while the buttons
            // still exist; only then are the buttons disposed.
            this.OptimizationManager = null;
            startButtonViewController.Dispose();
            startButtonViewController.Click -= StartButtonViewController_Click;
            stopButtonViewController.Dispose();
            stopButtonViewController.Click -= StopButtonViewController_Click;
            pauseButtonViewController.Dispose();
            pauseButtonViewController.Click -= PauseButtonViewController_Click;
            resumeButtonViewController.Dispose();
            resumeButtonViewController.Click -= ResumeButtonViewController_Click;
            base.Dispose();
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Each known state shows its own set of buttons: Ready shows only start, Processing shows
        /// stop and pause, and Paused shows stop and resume. Any other state leaves all four as
        /// they were.
        /// </summary>
        private void UpdateOptimizationState(OptimizationState obj)
        {
            switch (obj)
            {
                case OptimizationState.Ready:
                    startButtonViewController.Visible = true;
                    stopButtonViewController.Visible = false;
                    pauseButtonViewController.Visible = false;
                    resumeButtonViewController.Visible = false;
                    break;
                case OptimizationState.Processing:
                    startButtonViewController.Visible = false;
                    stopButtonViewController.Visible = true;
                    pauseButtonViewController.Visible = true;
                    resumeButtonViewController.Visible = false;
                    break;
                case OptimizationState.Paused:
                    startButtonViewController.Visible = false;
                    stopButtonViewController.Visible = true;
                    pauseButtonViewController.Visible = false;
                    resumeButtonViewController.Visible = true;
                    break;
                default:
                    break;
            }
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Changes that arrive while hidden are dropped here. UpdateVisibility catches up from the
        /// manager's State once the controller is shown.
        /// </summary>
        private void OptimizationManager_StateChanged(OptimizationState obj)
        {
            if (Visible)
                UpdateOptimizationState(obj);
        }

        private void StartButtonViewController_Click(object sender, EventArgs e)
        {
            this.Start?.Invoke();
        }

        private void StopButtonViewController_Click(object sender, EventArgs e)
        {
            // Stop, pause and resume do nothing when no manager is attached.
            this.OptimizationManager?.Stop();
        }

        private void PauseButtonViewController_Click(object sender, EventArgs e)
        {
            this.OptimizationManager?.Pause();
        }

        private void ResumeButtonViewController_Click(object sender, EventArgs e)
        {
            this.OptimizationManager?.Resume();
        }

        #endregion
    }
}
