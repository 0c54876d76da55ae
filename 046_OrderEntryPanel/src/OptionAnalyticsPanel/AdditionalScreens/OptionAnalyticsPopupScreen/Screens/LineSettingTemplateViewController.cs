/*
 * Binds one WhatIfParametersLine to a checkbox and a numeric field inside an inserted template.
 * Edits in either control are written straight into the line, then re-raised as this controller's
 * own ValueChanged. OnPopulate copies the line back into the controls. SetModel only swaps the
 * bound line, so a Populate must follow for the controls to show it.
 */
namespace OptionAnalyticsPanel.AdditionalScreens.OptionAnalyticsPopupScreen.Screens
{
	using global::OptionAnalyticsPanel.Business;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

	internal class LineSettingTemplateViewController : TemplateViewController
	{
		private const string CHECKBOX_SUFFIX_ID = "checkbox";
		private const string NUMERIC_SUFFIX_ID = "numeric";

		private WhatIfParametersLine lineSettingModel;

		internal CheckBoxViewController CheckboxController
		{
			get;
			private set;
		}

		internal NumericViewController NumericController
		{
			get;
			private set;
		}

		public LineSettingTemplateViewController(IHtmlBindable bindedObject, WhatIfParametersLine line, string templateName, string parentId = null)
			: base(bindedObject, templateName, parentId)
		{
			this.lineSettingModel = line;
			// Child ids are derived from this template's ElementId. For example, an ElementId of
			// "x" gives "x:checkbox" and "x:numeric", so the template markup must use the same
			// ids.
			this.CheckboxController = new CheckBoxViewController(bindedObject, this.ElementId + ":" + CHECKBOX_SUFFIX_ID);
			this.NumericController = new NumericViewController(bindedObject, this.ElementId + ":" + NUMERIC_SUFFIX_ID);
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();
			this.CheckboxController.Initialize();
			this.NumericController.Initialize();
			this.CheckboxController.ValueChanged += this.CheckboxController_ValueChanged;
			this.NumericController.ValueChanged += this.NumericController_ValueChanged;
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();
			this.CheckboxController.Populate();
			this.NumericController.Populate();
			this.CheckboxController.Checked = this.lineSettingModel.Enabled;
			// The double is converted to decimal here. A NaN, infinity or magnitude beyond
			// decimal's range throws OverflowException.
			this.NumericController.Value = (decimal)this.lineSettingModel.Value;
		}

		public override void Dispose()
		{
			base.Dispose();
			this.CheckboxController.Dispose();
			this.NumericController.Dispose();
		}

		private void NumericController_ValueChanged(ViewController viewController)
		{
			// The model is updated before the event is raised, so listeners already see the new
			// value.
			this.lineSettingModel.Value = (double)this.NumericController.Value;
			this.OnValueChanged(viewController);
		}

		private void CheckboxController_ValueChanged(ViewController viewController)
		{
			this.lineSettingModel.Enabled = this.CheckboxController.Checked;
			this.OnValueChanged(viewController);
		}

		internal void SetModel(WhatIfParametersLine whatIfParametersLine)
		{
			// Only the reference changes. Until OnPopulate runs, the controls keep the old line's
			// values, and later edits go to the new line.
			this.lineSettingModel = whatIfParametersLine;
		}
	}
}
