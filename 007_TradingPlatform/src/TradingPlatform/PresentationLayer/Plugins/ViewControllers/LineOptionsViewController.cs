/*
 * Edits one LineOptions value through five child controllers: a checkbox or plain label for the
 * caption, a colour picker, a numeric width box and a line-style drop-down. Child element ids are
 * built from this controller's ElementId plus a fixed suffix, so the HTML template must contain
 * matching elements. The children are created in the constructor, initialized in OnInitialize and
 * filled from lineOptions in OnPopulate, where the With* flags decide which editors are shown.
 * After SubscribeEvents, each child change writes one field into lineOptions and raises
 * LineOptionsUpdated with it. The checkbox state and the controller's own Enabled both drive
 * whether the colour, width and style editors accept input.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using System;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;

    /// <summary>
    /// Editor of line options: visibility, color, width and style.
    /// </summary>
    public class LineOptionsViewController : TemplateViewController, ILocalizable
    {
        public CheckBoxViewController checkboxViewController;
        public ColorPickerViewController lineColorViewController;
        public NumericViewController lineWidthViewController;
        public DropDownViewController lineStyleViewController;
        public LabelViewController labelViewController;
        private const string LINE_ITEM_ELEMENT_TEMPLATE = @"lineItem";
        public LineOptions lineOptions;


        public string ID => ElementId;
        /// <summary>
        /// Writes the caption to both the checkbox and the plain label, so it reads the same
        /// whichever one OnPopulate leaves visible; the getter reads only the checkbox copy.
        /// </summary>
        public string Label
        {
            get => checkboxViewController.Label;
            set
            {
                checkboxViewController.Label = value;
                labelViewController.Text = value;
            }
        }

        public string ColorText
        {
            get => lineColorViewController.Text;
            set => lineColorViewController.Text = value;
        }

        /// <summary>
        /// With the default id "line_style" this gives "line_style_Color"; the width, check, style
        /// and label ids follow the same pattern.
        /// </summary>
        private string colorPickerElementId => ElementId + "_Color";
        private string lineWidthElementId => ElementId + "_Width";
        private string checkBoxElementId => ElementId + "_Check";

        private string lineStyleElementId => ElementId + "_Style";

        private string lineItemLabelId => ElementId + "_Label";
        


        /// <summary>
        /// Raised with lineOptions after any of the four editors changes it; not raised by
        /// OnPopulate, which writes into the editors rather than into lineOptions.
        /// </summary>
        public event Action<LineOptions> LineOptionsUpdated;

        /// <summary>
        /// Initializes new instance.
        /// </summary>
        /// <param name="bindedObject">Visual container.</param>
        /// <param name="lineOptions">Edited line options.</param>
        /// <param name="elementId">Element id.</param>
        /// <param name="excludedStyles">Line styles not offered for selection.</param>
        public LineOptionsViewController(IHtmlBindable bindedObject, LineOptions lineOptions, string elementId = "line_style",
            LineStyle[] excludedStyles = null)
            : base(bindedObject, LINE_ITEM_ELEMENT_TEMPLATE, elementId)
        {
            // Replacing null with an empty array lets Except below run unconditionally and offer
            // every style.
            excludedStyles ??= Array.Empty<LineStyle>();
            this.lineOptions = lineOptions;
            checkboxViewController = new CheckBoxViewController(BindedObject, checkBoxElementId);
            lineColorViewController = new ColorPickerViewController(BindedObject, colorPickerElementId);
            lineWidthViewController = new NumericViewController(BindedObject, lineWidthElementId);
            // The drop-down lists each LineStyle enum value not in excludedStyles, showing its
            // description and carrying the enum value itself.
            lineStyleViewController = new DropDownViewController(BindedObject, lineStyleElementId)
            {
                Items = Enum.GetValues(typeof(LineStyle))
                .Cast<LineStyle>()
                .Except(excludedStyles)
                .Select(a => new ComboItem(a.GetDescription(), a))
                .ToList()
            };

            labelViewController = new LabelViewController(BindedObject, lineItemLabelId);
          
        }

        /// <inheritdoc/>
        public override string Tooltip 
        {
            get => base.Tooltip;
            set
            {
                base.Tooltip = value;
            } 
        }

        /// <inheritdoc/>
        protected override string MainElementId => base.MainElementId;

        /// <inheritdoc/>
        protected override void OnInitialize()
        {
            base.OnInitialize();
            lineColorViewController.Initialize();
            lineWidthViewController.Initialize();
            // The 1 to 10 range is a default; OnPopulate replaces the maximum with
            // lineOptions.MaximumWidth when a numeric editor is wanted.
            lineWidthViewController.Minimum = 1;
            lineWidthViewController.Maximum = 10;

            checkboxViewController.Initialize();
            lineStyleViewController.Initialize();
            labelViewController.Initialize();
            lineColorViewController.Text = LineOptions.COLOR_NO_FILL;
        }

        /// <inheritdoc/>
        protected override void OnPopulate()
        {
            base.OnPopulate();
            lineColorViewController.Populate();
            lineWidthViewController.Populate();
            checkboxViewController.Populate();
            lineStyleViewController.Populate();
            labelViewController.Populate();

            // If lineOptions.LineStyle is among the excluded styles no item matches,
            // FirstOrDefault yields null and the drop-down is left with no selection.
            var lineStyleItem = lineStyleViewController.Items.FirstOrDefault(a => a.Value.CompareTo(lineOptions.LineStyle) == 0);
            lineStyleViewController.SelectedItem = lineStyleItem;
            // With a checkbox, its checked state mirrors lineOptions.Enabled; without one, the
            // plain label shows the caption and the hidden checkbox is forced to checked.
            if (lineOptions.WithCheckBox)
            {
                labelViewController.Visible = false;
                checkboxViewController.Visible = true;
                checkboxViewController.Checked = lineOptions.Enabled;
            }
            else
            {
                labelViewController.Visible = true;
                checkboxViewController.Visible = false;
                checkboxViewController.Checked = true;
            }

            // The maximum is set before the value so a width above the default limit of 10 can be
            // shown when MaximumWidth allows it.
            if (lineOptions.WithNumeric)
            {
                lineWidthViewController.Maximum = lineOptions.MaximumWidth;
                lineWidthViewController.Value = lineOptions.Width;
            }
            else
            {
                lineWidthViewController.Visible = false;
            }

            // The colour picker keeps the COLOR_NO_FILL text set in OnInitialize; only its Color
            // is taken from lineOptions.
            if (lineOptions.WithColor)
            {
                lineColorViewController.Color = lineOptions.Color;
            }
            else
            {
                lineColorViewController.Visible = false;
            }
        }

        /// <inheritdoc/>
        public override void Localize()
        {
            base.Localize();
        }
        /// <inheritdoc/>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            checkboxViewController.ValueChanged += OnValueChanged;
            lineWidthViewController.ValueChanged += LineWidthController_ValueChanged;
            lineColorViewController.ValueChanged += LineColorViewController_ValueChanged;
            lineStyleViewController.ValueChanged += LineStyleController_ValueChanged;
        }

        private void LineStyleController_ValueChanged(ViewController obj)
        {
            var selectedItem = lineStyleViewController.SelectedItem;
            // The pattern match skips a null selection or an item whose value is not a LineStyle,
            // so no update is raised then.
            if (selectedItem?.Value is LineStyle ls)
            {
                lineOptions.LineStyle = ls;
                LineOptionsUpdated?.Invoke(lineOptions);
            }
        }

        private void LineColorViewController_ValueChanged(ViewController controller)
        {
            lineOptions.Color = lineColorViewController.Color;
            LineOptionsUpdated?.Invoke(lineOptions);
        }

         
        private void LineWidthController_ValueChanged(ViewController controller)
        {
            // The cast to int drops any fractional part of the numeric editor's value before
            // storing the width.
            lineOptions.Width = (int)lineWidthViewController.Value;
            LineOptionsUpdated?.Invoke(lineOptions);
        }

        /// <summary>
        /// Handles the checkbox: stores the new Enabled flag, notifies listeners, then locks or
        /// unlocks the colour, width and style editors to match the checked state.
        /// </summary>
        private void OnValueChanged(ViewController controller)
        {
            lineOptions.Enabled = checkboxViewController.Checked;
            LineOptionsUpdated?.Invoke(lineOptions);
            HandleElementsEnability(checkboxViewController.Checked);
        }

        /// <summary>
        /// Only the three value editors are switched; the checkbox and label stay enabled so the
        /// line can be switched back on.
        /// </summary>
        private void HandleElementsEnability(bool isEnabled)
        {
            lineColorViewController.Enabled = isEnabled;
            lineWidthViewController.Enabled = isEnabled;
            lineStyleViewController.Enabled = isEnabled;
        }

        /// <inheritdoc/>
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
        }

        /// <inheritdoc/>
        protected override void UpdateEnability()
        {
            base.UpdateEnability();

            // Applies this controller's own Enabled to the three editors whenever the base class
            // recomputes enability.
            HandleElementsEnability(Enabled);
        }

        /// <inheritdoc/>
        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();
        }
    }
}
