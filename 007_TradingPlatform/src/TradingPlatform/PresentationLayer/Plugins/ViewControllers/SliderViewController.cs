/*
 * Maps mouse drags and wheel turns on an HTML plate to a step between 0 and StepsCount, and shows
 * that step as a percentage-width progress bar and a percentage text. A mouse down on the plate
 * sets a held flag, and while it is set, mouse moves on the tracking element turn the pointer's
 * clientX into a step through Update. Each real change of CurrentStep goes through
 * UpdateVisualState and then raises the value-changed notification. The plate's size is read
 * asynchronously after initialization and on visibility changes, and that cached width sets how
 * many pixels one step covers.
 */
using System;
using System.Drawing;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    public partial class SliderViewController : ViewController
    {
        private readonly string plateId;
        private readonly string sliderId;
        private readonly string progressId;

        /// <summary>
        /// Lower bound for StepsCount; it keeps the step count above zero, which the divisions in
        /// PixelsPerStep and UpdateVisualState rely on.
        /// </summary>
        private const ulong Min = 1;
        private const ulong Max = ulong.MaxValue;
        private const string pixelPostfix = "px";
        private const string percentPostfix = "%";
        private const string sliderClass = "slider";
        private const string sliderProgressClass = "progress";
        private const string plateClass = "plate";

        /// <summary>
        /// True from a mouse down on the plate until the next mouse up or mouse leave on the
        /// tracking element; mouse moves change the step only while it is set.
        /// </summary>
        private bool held;
        /// <summary>
        /// Cached plate rectangle, filled by UpdatePlateBoundsAsync; its width is what
        /// PixelsPerStep divides.
        /// </summary>
        private Rectangle plateBounds;
        /// <summary>
        /// Element whose mousemove, mouseleave and mouseup events drive dragging; it falls back to
        /// the plate when none is given.
        /// </summary>
        private readonly string mouseMoveElementId;
        private ulong stepsCount = Min;
        private ulong currentStep;
        /// <summary>
        /// Width in pixels of one step; a zero plate width gives 1 so the division in Update cannot
        /// divide by zero. Example: a 200 px plate with 50 steps gives 4 px per step; with 1000 steps
        /// it gives 0.2 px.
        /// </summary>
        private decimal PixelsPerStep => this.plateBounds.Width > 0 ? (decimal)this.plateBounds.Width / this.StepsCount : 1;
        private string text;

        /// <summary>
        /// Step count.
        /// The value is limited between 1 and <see cref="ulong.MaxValue" />.
        /// </summary>
        [Bindable("stepsCount")]
        public virtual ulong StepsCount
        {
            get
            {
                return this.stepsCount;
            }
            set
            {
                // Clamps into [Min, Max] before storing, so 0 becomes 1; the Min call changes
                // nothing for a ulong because Max is ulong.MaxValue.
                value = Math.Min(Max, value);
                value = Math.Max(Min, value);

                this.SetValue(ref this.stepsCount, value);
            }
        }

        /// <summary>
        /// Current slider step.
        /// Cannot be greater than <see cref="StepsCount" />
        /// </summary>
        [Bindable("currentStep")]
        public ulong CurrentStep
        {
            get
            {
                return this.currentStep;
            }
            set
            {
                // Clamps to StepsCount, so setting 70 with 50 steps stores 50; when the stored
                // value is unchanged, SetValue returns false and neither the progress bar nor the
                // value-changed event is touched.
                value = Math.Min(this.StepsCount, value);

                if (!this.SetValue(ref this.currentStep, value))
                {
                    return;
                }

                this.UpdateVisualState();
                this.OnValueChanged(null);
            }
        }

        /// <summary>
        /// Slider Text.
        /// </summary>
        public string Text
        {
            get
            {
                return this.text;
            }
            set
            {
                this.text = value;
                this.BindedObject.UpdateHtml(this.ElementId + dotPostfix, HtmlAction.SetInnerHtml, this.text);
            }
        }

        protected override string MainElementId
        {
            get
            {
                return this.plateId;
            }
        }

        /// <summary>
        /// Creates new instance of <see cref="SliderViewController" />.
        /// </summary>
        /// <param name="bindedObject">The object to whom will be binded.</param>
        /// <param name="elementId">The current slider identifier on the architect form.</param>
        /// <param name="mouseMoveElementId">Id for mouse move events.</param>
        public SliderViewController(IHtmlBindable bindedObject, string elementId, string mouseMoveElementId) : base(bindedObject, elementId)
        {
            // plateId must be assigned before the fallback below reads MainElementId, which
            // returns it.
            this.plateId = this.ElementId + sliderPlatePostfix;
            this.sliderId = this.ElementId + sliderPostfix;
            this.progressId = this.ElementId + sliderProgressPostfix;

            if (string.IsNullOrEmpty(mouseMoveElementId))
            {
                this.mouseMoveElementId = this.MainElementId;
                return;
            }

            this.mouseMoveElementId = mouseMoveElementId;
        }

        /// <summary>
        /// Initializes the controller.
        /// </summary>
        protected override async void OnInitialize()
        {
            base.OnInitialize();
            // Bounds are loaded only after base initialization; when they arrive, the progress bar
            // is redrawn with the new size.
            await this.UpdatePlateBoundsAsync();
        }

        /// <summary>
        /// Subscribes all necessary events.
        /// </summary>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            // Mouse down, enter, plate mouse up and wheel are bound to the plate, while move,
            // leave and the drag-ending mouse up are bound to the tracking element.
            this.BindedObject.AddEventHandler(this.MainElementId, mousedown, this.OnMouseDown, true);
            this.BindedObject.AddEventHandler(this.mouseMoveElementId, mousemove, this.OnMouseMove, true);
            this.BindedObject.AddEventHandler(this.mouseMoveElementId, mouseleave, this.OnMouseLeave, false);
            this.BindedObject.AddEventHandler(this.MainElementId, mouseenter, this.OnMouseEnter, true);
            this.BindedObject.AddEventHandler(this.MainElementId, mouseup, this.OnPlateMouseUp, true);
            this.BindedObject.AddEventHandler(this.MainElementId, wheel, this.OnMouseWheel, true);
            this.BindedObject.AddEventHandler(this.mouseMoveElementId, mouseup, this.OnMouseUp, true);
        }

        /// <summary>
        /// Stops subscribing to all events.
        /// </summary>
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            this.BindedObject.RemoveEventHandler(this.MainElementId, mousedown, this.OnMouseDown);
            this.BindedObject.RemoveEventHandler(this.mouseMoveElementId, mousemove, this.OnMouseMove);
            this.BindedObject.RemoveEventHandler(this.mouseMoveElementId, mouseleave, this.OnMouseLeave);
            this.BindedObject.RemoveEventHandler(this.MainElementId, mouseenter, this.OnMouseEnter);
            this.BindedObject.RemoveEventHandler(this.MainElementId, mouseup, this.OnPlateMouseUp);
            this.BindedObject.RemoveEventHandler(this.MainElementId, wheel, this.OnMouseWheel);
            this.BindedObject.RemoveEventHandler(this.mouseMoveElementId, mouseup, this.OnMouseUp);
        }

        /// <summary>
        ///  Updates the visibility of the elements in the control panel.
        /// </summary>
        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();

            // Not awaited, so the bounds refresh and redraw finish after this method returns.
            this.UpdatePlateBoundsAsync();
        }

        private void OnMouseEnter(string elementId, object args)
        {
            this.BindedObject.UpdateHtml(this.sliderId, HtmlAction.AddClass, hoverClass);
        }

        private void OnMouseDown(string elementId, object args)
        {
            this.held = true;
        }

        private void OnMouseLeave(string elementId, object args)
        {
            this.held = false;
        }

        private void OnMouseMove(string elementId, object args)
        {
            if (!this.held)
            {
                return;
            }

            this.Update(args);
        }

        private void OnMouseUp(string elementId, object args)
        {
            this.held = false;
        }

        private void OnPlateMouseUp(string elementId, object args)
        {
            this.BindedObject.UpdateHtml(this.sliderId, HtmlAction.RemoveClass, hoverClass);
        }

        private void OnMouseWheel(string elementId, object args)
        {
            if (!this.Enabled)
            {
                return;
            }

            // Only an int payload is handled: a negative value steps up by one and any other value
            // steps down by one; the CurrentStep setter caps increments at StepsCount, and the > 0
            // check keeps the unsigned step from wrapping below zero.
            if (args is int)
            {
                int direction = (int)args;
                if (direction < 0)
                {
                    if (this.CurrentStep <= this.StepsCount)
                    {
                        this.CurrentStep++;
                    }
                }
                else
                {
                    if (this.CurrentStep > 0)
                    {
                        this.CurrentStep--;
                    }
                }
            }
        }

        /// <summary>
        /// Updates <see cref="CurrentStep"/> depending on mouse position from <param name="args"></param>.
        /// </summary>
        /// <param name="args">Update arguments.
        /// Should be dynamic type object containing int <b>clientX</b> member.
        /// </param>
        private void Update(object args)
        {
            if (!this.Enabled)
            {
                return;
            }

            // The payload is read through dynamic so clientX can be taken from the ExpandoObject;
            // any other payload type is ignored.
            dynamic clientX = args as System.Dynamic.ExpandoObject;
            if (clientX == null)
            {
                return;
            }

            int mouseX = clientX.clientX;
            // Positions left of the control clamp to step 0, and positions past the end are capped
            // at StepsCount. Example: Bounds.X 100, a 200 px plate and 50 steps give 4 px per
            // step; clientX 150 gives 50 / 4 = 12.5, which Math.Round's default to-even rounding
            // makes 12; clientX 400 gives 75, which is capped to 50.
            int minimum = this.Bounds.X;
            decimal step = Math.Round((Math.Max(mouseX, minimum) - minimum) / this.PixelsPerStep);

            this.CurrentStep = (ulong)Math.Min(step, this.StepsCount);
        }

        /// <summary>
        /// Updates slider progress depending on current step.
        /// </summary>
        private void UpdateVisualState()
        {
            // Rounded share of the way from 0 to StepsCount: 12 of 50 steps gives 24, so the
            // progress style becomes "width: 24%" and the text becomes "24%".
            int persent = (int)Math.Round(((decimal)this.CurrentStep) / this.StepsCount * 100);
            this.BindedObject.UpdateHtml(this.progressId, HtmlAction.SetStyle, $"width: {persent}{percentPostfix}");

            this.UpdateDotToolTip(persent);
        }

        /// <summary>
        /// Updates dot's tooltip.
        /// </summary>
        /// <param name="value">Tooltip text.</param>
        protected virtual void UpdateDotToolTip(decimal value)
        {
            this.Text = value.ToString() + percentPostfix;
        }

        private async Task UpdatePlateBoundsAsync()
        {
            // While the control is hidden, the cached bounds and the progress bar are left as they
            // are.
            if (!this.Visible)
            {
                return;
            }

            // GetPlateBounds blocks for its pause, so it runs on a pool thread through Task.Run
            // and the calling thread isn't held.
            this.plateBounds = await Task.Run(this.GetPlateBounds);
            this.UpdateVisualState();
        }

        private Rectangle GetPlateBounds()
        {
            Task.Delay(100).Wait();
            return this.Bounds;
        }
    }
}
