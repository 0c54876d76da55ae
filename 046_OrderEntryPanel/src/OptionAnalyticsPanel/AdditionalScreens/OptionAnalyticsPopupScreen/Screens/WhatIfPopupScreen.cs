/*
 * Builds the what-if settings panel in the browser and keeps a WhatIfParameters model in step with
 * it. Populate inserts the templates in a fixed order under the main element and wires a
 * controller to each input, with one line controller per model line. Control events update the
 * model and raise a dirty flag. OnAsyncTimer then hands the model to the renderer on the next
 * tick, so several edits within one interval cause a single renderer update. Changing the lines
 * type replaces the model and reformats the numeric fields. PrepareAndClear tears everything down.
 */
namespace OptionAnalyticsPanel.AdditionalScreens.OptionAnalyticsPopupScreen.Screens
{
	using System.Collections.Generic;
	using global::OptionAnalyticsPanel.Business;
	using global::OptionAnalyticsPanel.InnerRenderers;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

	/// <summary>
	/// Creates views for WhatIf screen.
	/// </summary>
	public class WhatIfPopupScreen : IOptionAnalyticsPopupScreen
	{
		private const string WHATIF_ENABLE_TEMPLATE_NAME = "whatIf_enable";
		private const string SEPARATOR_TEMPLATE_NAME = "separator";
		private const string LINES_LABEL_TEMPLATE_NAME = "lines_label";
		private const string TIME_DECAY_LABEL_TEMPLATE_NAME = "timeDecay_label";
		private const string VOLATILITY_LABEL_TEMPLATE_NAME = "volatility_label";
		private const string FIXED_VALUE_TEMPLATE_NAME = "fixed_control";
		private const string LINES_SELECT_TEMPLATE_NAME = "lines_select";
		private const string SCROLLABLE_LIST_TEMPLATE_NAME = "scrollableList";
		private const string OPTIONS_WHAT_IF_TEMPLATE_NAME = "optionsWhatIf";
		private const string LINE_SETTING_TEMPLATE_NAME = "line";

		private const string MAIN_ELEMENT_ID = "whatIfSettings";
		/// <summary>
		/// These ids take the form "template:parent" and name the template instances inserted under
		/// the main element.
		/// </summary>
		private const string SEPARATOR_ID = "separator:whatIfSettings";
		private const string LINES_SELECT_ID = "lines_select:whatIfSettings";
		private const string SCROLLABLE_LIST_ID = "scrollableList:whatIfSettings";

		private readonly AnalyticsRenderer analyticsRenderer;
		/// <summary>
		/// Taken from the renderer in the constructor and replaced by a new instance when the lines
		/// type changes. The renderer receives it through OnAsyncTimer.
		/// </summary>
		private WhatIfParameters model;
		private readonly IHTMLNativeControl browser;
		private CheckBoxViewController enabilityController;
		private NumericViewController fixedValueController;
		private DropDownViewController linesTypeController;
		private List<LineSettingTemplateViewController> lineSettingControllers;
		/// <summary>
		/// Set by control handlers and cleared by OnAsyncTimer once the model has been pushed to
		/// the renderer.
		/// </summary>
		private bool needToUpdateRenderer;
		/// <summary>
		/// Held false while this class sets control values itself, so those programmatic changes do
		/// not mark the model as dirty.
		/// </summary>
		private bool allowCallEvent = true;

		/// <summary>
		/// Initializes a new instance of the <see cref="WhatIfPopupScreen" /> class.
		/// </summary>
		/// <param name="renderer">Instance of <see cref="OptionAnalyticsPanel.InnerRenderers.AnalyticsRenderer"/>.</param>
		/// <param name="browser">Object, implementing <see cref="IHTMLNativeControl"/> interface.</param>
		public WhatIfPopupScreen(AnalyticsRenderer renderer, IHTMLNativeControl browser)
		{
			this.analyticsRenderer = renderer;
			this.browser = browser;

			if (this.analyticsRenderer.WhatIfParameters != null)
			{
				this.model = this.analyticsRenderer.WhatIfParameters;
			}

			this.lineSettingControllers = new List<LineSettingTemplateViewController>();
		}

		/// <inheritdoc/>
		public void Populate()
		{
			// Makes the panel visible again, since PrepareAndClear hides it.
			this.browser.UpdateHtml(MAIN_ELEMENT_ID, HtmlAction.Display, "true");

			this.browser.InsertTemplate(WHATIF_ENABLE_TEMPLATE_NAME, WHATIF_ENABLE_TEMPLATE_NAME, MAIN_ELEMENT_ID);
			// The checkbox id equals the template name because the template was inserted with that
			// name as its element id.
			this.enabilityController = new CheckBoxViewController(this.browser, WHATIF_ENABLE_TEMPLATE_NAME);
			this.enabilityController.Initialize();
			this.enabilityController.Populate();
			this.enabilityController.Checked = this.model.Enabled;
			// The handler is attached after Checked is set, so the initial value is not treated as
			// a user edit.
			this.enabilityController.ValueChanged += this.EnabilityController_ValueChanged;

			this.browser.InsertTemplate(SEPARATOR_TEMPLATE_NAME, SEPARATOR_ID, MAIN_ELEMENT_ID);

			this.browser.InsertTemplate(LINES_LABEL_TEMPLATE_NAME, LINES_LABEL_TEMPLATE_NAME, MAIN_ELEMENT_ID);

			this.browser.InsertTemplate(LINES_SELECT_TEMPLATE_NAME, LINES_SELECT_ID, MAIN_ELEMENT_ID);
			this.linesTypeController = new DropDownViewController(this.browser, LINES_SELECT_ID);
			this.linesTypeController.Initialize();
			this.linesTypeController.Populate();
			this.linesTypeController.Items = OptionAnalyticsUtils.GetLocalizedWhatIfLinesTypes();
			// Items must be assigned before SetValue, so the enum value has a matching entry to
			// select.
			this.linesTypeController.SetValue((int)this.model.WhatIfType);
			this.linesTypeController.ValueChanged += this.LinesTypeController_ValueChanged;

			this.browser.InsertTemplate(TIME_DECAY_LABEL_TEMPLATE_NAME, TIME_DECAY_LABEL_TEMPLATE_NAME, MAIN_ELEMENT_ID);

			this.browser.InsertTemplate(FIXED_VALUE_TEMPLATE_NAME, FIXED_VALUE_TEMPLATE_NAME, MAIN_ELEMENT_ID);
			this.fixedValueController = new NumericViewController(this.browser, FIXED_VALUE_TEMPLATE_NAME);
			this.fixedValueController.Initialize();
			this.fixedValueController.Populate();
			// The field's format and value are set later, in SetUpNumericControllers, once the
			// line controllers exist.
			this.fixedValueController.ValueChanged += this.FixedValueController_ValueChanged;

			this.browser.InsertTemplate(VOLATILITY_LABEL_TEMPLATE_NAME, VOLATILITY_LABEL_TEMPLATE_NAME, MAIN_ELEMENT_ID);

			this.browser.InsertTemplate(SCROLLABLE_LIST_TEMPLATE_NAME, SCROLLABLE_LIST_ID, MAIN_ELEMENT_ID);
			this.browser.InsertTemplate(OPTIONS_WHAT_IF_TEMPLATE_NAME, OPTIONS_WHAT_IF_TEMPLATE_NAME, SCROLLABLE_LIST_ID);

			// List of line settings block
			for (int i = 0; i < this.model.Lines.Count; i++)
			{
				// Line controllers are only initialized here. SetUpNumericControllers populates
				// them after setting their numeric format.
				LineSettingTemplateViewController controller = new LineSettingTemplateViewController(this.browser, this.model.Lines[i], LINE_SETTING_TEMPLATE_NAME, OPTIONS_WHAT_IF_TEMPLATE_NAME);
				controller.Initialize();
				controller.ValueChanged += this.LineSetting_ValueChanged;
				this.lineSettingControllers.Add(controller);
			}

			// Guards the initial formatting, so filling the controls does not trigger a renderer
			// update.
			this.allowCallEvent = false;
			this.SetUpNumericControllers(this.model.WhatIfType);
			this.allowCallEvent = true;
		}

		/// <inheritdoc/>
		public void Localize()
		{
			this.browser.UpdateHtml(LINES_LABEL_TEMPLATE_NAME, HtmlAction.InnerText, loc._("Lines:"));

			// The label texts depend on the type, and types other than TimeTick and TimeChange
			// leave both labels unchanged.
			if (this.model.WhatIfType == WhatIfType.TimeTick)
			{
				// For TimeTick, the fixed field under the first label holds whole days, and the
				// line fields hold volatility shifts with two decimals. This matches
				// SetUpNumericControllers.
				this.browser.UpdateHtml(TIME_DECAY_LABEL_TEMPLATE_NAME, HtmlAction.InnerText, loc._("Time decay, days:"));
				this.browser.UpdateHtml(VOLATILITY_LABEL_TEMPLATE_NAME, HtmlAction.InnerText, loc._("Volatility shift, %:"));
			}
			else if (this.model.WhatIfType == WhatIfType.TimeChange)
			{
				// For TimeChange the roles swap: the fixed field is a two-decimal volatility
				// shift, and the lines are whole days.
				this.browser.UpdateHtml(TIME_DECAY_LABEL_TEMPLATE_NAME, HtmlAction.InnerText, loc._("Volatility shift, %:"));
				this.browser.UpdateHtml(VOLATILITY_LABEL_TEMPLATE_NAME, HtmlAction.InnerText, loc._("Time decay, days:"));
			}
		}

		/// <inheritdoc/>
		public void Dispose()
		{
			// clear block
			this.PrepareAndClear();
		}

		/// <inheritdoc/>
		public void OnAsyncTimer()
		{
			if (this.needToUpdateRenderer)
			{
				// Assigning through the renderer's setter delivers the current model. The flag is
				// reset, so later ticks do nothing until another edit.
				this.analyticsRenderer.WhatIfParameters = this.model;
				this.needToUpdateRenderer = false;
			}
		}

		/// <inheritdoc/>
		public void PrepareAndClear()
		{
			// clear content
			this.browser.UpdateHtml(MAIN_ELEMENT_ID, HtmlAction.InnerText, string.Empty);

			// dispose controllers
			if (this.enabilityController != null)
			{
				// Each controller is unhooked before it is disposed. The null checks let this run
				// on a screen whose Populate never ran.
				this.enabilityController.ValueChanged -= this.EnabilityController_ValueChanged;
				this.enabilityController.Dispose();
			}

			if (this.fixedValueController != null)
			{
				this.fixedValueController.ValueChanged -= this.FixedValueController_ValueChanged;
				this.fixedValueController.Dispose();
			}

			if (this.linesTypeController != null)
			{
				this.linesTypeController.ValueChanged -= this.LinesTypeController_ValueChanged;
				this.linesTypeController.Dispose();
			}

			foreach (LineSettingTemplateViewController controller in this.lineSettingControllers)
			{
				controller.ValueChanged -= this.LineSetting_ValueChanged;
				controller.Dispose();
			}

			// Emptied so a later Populate, which appends to this list, starts with no stale
			// controllers.
			this.lineSettingControllers.Clear();

			// hide settings
			this.browser.UpdateHtml(MAIN_ELEMENT_ID, HtmlAction.Display, "false");
		}

		private void EnabilityController_ValueChanged(ViewController viewController)
		{
			// The model changes even while allowCallEvent is false. Only the dirty flag is
			// suppressed.
			this.model.Enabled = this.enabilityController.Checked;
			if (this.allowCallEvent)
			{
				this.needToUpdateRenderer = true;
			}
		}

		private void FixedValueController_ValueChanged(ViewController viewController)
		{
			this.model.FixedValue = (double)this.fixedValueController.Value;
			if (this.allowCallEvent)
			{
				this.needToUpdateRenderer = true;
			}
		}

		private void LinesTypeController_ValueChanged(ViewController viewController)
		{
			WhatIfType newType = (WhatIfType)this.linesTypeController.SelectedItem.Value;
			// Selecting the type already in use returns early, so the current line settings are
			// not reset.
			if (this.model.WhatIfType.Equals(newType))
			{
				return;
			}

			this.allowCallEvent = false;
			// The fresh model drops the previous fixed value and line settings, and only Enabled
			// and the type carry over. SetUpNumericControllers indexes its Lines by controller
			// count, so it needs at least as many lines as there are controllers.
			this.model = new WhatIfParameters();
			this.model.Enabled = this.enabilityController.Checked;
			this.model.WhatIfType = (WhatIfType)this.linesTypeController.SelectedItem.Value;
			this.Localize();
			this.SetUpNumericControllers(this.model.WhatIfType);
			this.allowCallEvent = true;

			// Set explicitly after re-enabling events, because the handlers fired during
			// reformatting were suppressed, yet the replaced model still has to reach the
			// renderer.
			this.needToUpdateRenderer = true;
		}

		private void LineSetting_ValueChanged(ViewController viewController)
		{
			if (this.allowCallEvent)
			{
				this.needToUpdateRenderer = true;
			}
		}

		private void SetUpNumericForInt(NumericViewController viewController)
		{
			// Whole-day format: step 1, no negatives, no decimals.
			viewController.Increment = 1m;
			viewController.Minimum = 0;
			viewController.DecimalPlaces = 0;
		}

		private void SetUpNumericForDouble(NumericViewController viewController)
		{
			// Two-decimal format with step 0.01 and no effective lower bound, so a value such as
			// -1.25 is accepted.
			viewController.Increment = 0.01m;
			viewController.Minimum = decimal.MinValue;
			viewController.DecimalPlaces = 2;
		}

		private void SetUpNumericControllers(WhatIfType type)
		{
			for (int i = 0; i < this.lineSettingControllers.Count; ++i)
			{
				if (type == WhatIfType.TimeChange)
				{
					this.SetUpNumericForInt(this.lineSettingControllers[i].NumericController);
				}
				else if (type == WhatIfType.TimeTick)
				{
					this.SetUpNumericForDouble(this.lineSettingControllers[i].NumericController);
				}

				// Rebinds each line controller to the current model's line. After a type change,
				// this keeps edits from going to the discarded model.
				this.lineSettingControllers[i].SetModel(this.model.Lines[i]);
				this.lineSettingControllers[i].Populate();
			}

			// The fixed field always takes the opposite format to the lines. For example,
			// TimeChange gives whole-day lines and a two-decimal fixed value.
			if (type == WhatIfType.TimeChange)
			{
				this.SetUpNumericForDouble(this.fixedValueController);
			}
			else if (type == WhatIfType.TimeTick)
			{
				this.SetUpNumericForInt(this.fixedValueController);
			}

			this.fixedValueController.Value = (decimal)this.model.FixedValue;
			this.fixedValueController.Populate();
		}
	}
}
