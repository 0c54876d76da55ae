/*
 * Maps a decimal range onto the base slider's integer steps by deriving StepsCount and
 * CurrentValue from FromValue, ToValue and Increment, then shows the result in the bound HTML.
 */
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
// using Color = TradingPlatform.BusinessLayer.Utils.Color; (unused here; no such type)

namespace ChartPanel.AdditionalScreens.OrderFlowSurfaceScreen
{
    class NumericSliderViewController: SliderViewController
    {
        public NumericSliderViewController(IHtmlBindable bindedObject, string elementId, string mouseMoveElementId)
            : base(bindedObject, elementId, mouseMoveElementId)
        {
            this.FromValue = 0;
            this.ToValue = 1;
            this.Increment = 1;
        }

        public decimal FromValue { get; set; }
        public decimal ToValue { get; set; }
        public decimal Increment { get; set; }
        public decimal CurrentValue
        {
            get { return this.FromValue + Increment * CurrentStep; }
            // Division then cast truncates: with FromValue 0 and Increment 0.5, setting 1.3 gives
            // step 2, which reads back as 1.0.
            set { this.CurrentStep = (ulong)((value - FromValue) / Increment); }
        }

        /// <summary>
        /// Recomputed from the range on each read, and the empty setter discards assigned counts;
        /// the defaults 0 to 1 by 1 give one step.
        /// </summary>
        public override ulong StepsCount
        {
            get
            {
                return (ulong)((ToValue - FromValue) / Increment);
            }

            set
            {

            }
        }

        protected override void UpdateDotToolTip(decimal value)
        {
            // Shows the value derived from the current step, not the passed argument.
            this.Text = CurrentValue.ToString();
        }

        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();
            // Shows or hides the VisibilityElementId element to match Visible once the base update
            // has run.
            this.BindedObject.UpdateHtml(VisibilityElementId, this.Visible ? HtmlAction.Show : HtmlAction.Hide, "none");
        }
    }
}
