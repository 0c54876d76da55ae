/*
 * Shows the simulator state on the "status" label through CSS classes. The State setter first
 * removes all five state classes, then adds those for the new state, so only the current state's
 * styling remains. Both error states share dangerColor, and WaitingForConnection combines
 * warningColor with blinking.
 */
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingSimulatorPanel.Business;

namespace TradingSimulatorPanel.ViewControllers
{
    internal sealed class StatusLabelViewController : LabelViewController
    {
        private TradingSimulatorState state;
        public TradingSimulatorState State
        {
            get => this.state;
            set
            {
                this.state = value;

                // Removing every class first keeps classes from a previous state from stacking up
                // with the new ones.
                this.RemoveClass("active");
                this.RemoveClass("ready");
                this.RemoveClass("dangerColor");
                this.RemoveClass("warningColor");
                this.RemoveClass("blinking");

                switch (this.state)
                {
                    case TradingSimulatorState.ParametersError:
                    case TradingSimulatorState.ConnectionError:
                        this.AddClass("dangerColor");
                        break;
                    case TradingSimulatorState.ReadyToRun:
                        this.AddClass("ready");
                        break;
                    case TradingSimulatorState.WaitingForConnection:
                        this.AddClass("warningColor");
                        this.AddClass("blinking");
                        break;
                    case TradingSimulatorState.Running:
                        this.AddClass("active");
                        break;
                }
            }
        }

        /// <summary>
        /// Binds to the element with id "status" in the given browser host.
        /// </summary>
        public StatusLabelViewController(IHtmlBindable bindedObject) : base(bindedObject, "status")
        {

        }
    }
}
