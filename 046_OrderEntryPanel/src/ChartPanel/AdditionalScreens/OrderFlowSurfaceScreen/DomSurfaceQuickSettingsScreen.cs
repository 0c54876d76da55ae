/*
 * Runs a small quick-settings window for a DOM surface chart layer and binds its HTML controls two
 * ways to a DomSurfaceSettings object and a ChartMvcModel. Initialize must run first: it creates
 * every view controller against Window.Browser, sets its ranges and hooks its ValueChanged
 * handler. Populate then receives the settings, a callback that opens the full settings screen,
 * and the chart model, and pushes their current values into the controls. After that, each handler
 * copies the edited control value back into the settings or into the chart's custom tick size. The
 * isPopulatingNow flag stops the tick-size handlers from writing back while Populate fills the
 * controls.
 */
namespace ChartPanel.AdditionalScreens.OrderFlowSurfaceScreen;

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

/// <summary>
/// Plugin entry for the quick panel; GetInfo supplies its metadata and DefaultSize its initial
/// window size.
/// </summary>
public class DomSurfaceQuickSettingsScreen : Plugin
{
	/// <summary>
	/// Passed as the third constructor argument to every slider controller, alongside the slider's
	/// own element id.
	/// </summary>
	private const string CONTEXT_BODY_ID = "quickPanel";

	/// <summary>
	/// Element ids, each passed with Window.Browser to the view controller that owns that control
	/// in the template named in GetInfo.
	/// </summary>
	private const string DOM_LEVELS_CONTRAST_ID = "domLevelsContrast";
	private const string DOM_LEVELS_COUNT_ID = "domLevelCount";

	private const string TRADES_MARKER_SIZE_ID = "tradesMarkerSize";
	private const string TRADES_MARKER_OPACITY_ID = "tradesMarkerOpacity";
	private const string TRADES_SIZE_MODE_ID = "tradesSizeMode";
	private const string TRADES_SIZE_ID = "tradesSize";
	private const string MINIMAL_TRADES_SIZE_ID = "minimalTradesSize";

	private const string LEVEL2_SIZE_MODE_ID = "level2SizeMode";
	private const string LEVEL2_MIN_SIZE_ID = "level2MinSize";
	private const string LEVEL2_MAX_SIZE_ID = "level2MaxSize";
	private const string LEVEL2_LOWER_CUT_OFF_ID = "level2LowerCutOff";
	private const string LEVEL2_UPPER_CUT_OFF_ID = "level2UpperCutOff";

	private const string SETTINGS_ID = "settings";
	private const string AUTO_CUSTOM_STEP_ID = "autocustomstep";
	private const string CUSTOM_STEP_ID = "customStep";

	private SliderViewController domLevelsContrastSliderController;                 // slider controller for DOM levels contrast
	private NumericViewController domLevelsCountNumericController;                  // numeric controller for DOM levels count 
	private NumericSliderViewController tradesMarkerSizeSliderController;           // numeric slider controller for trades marker size
	private SliderViewController tradesMarkerOpacitySliderController;               // slider controller for trades marker opacity
	private DropDownViewController tradesSizeModeDropDownController;                // dropdown controller for trades size mode
	private NumericViewController tradesSizeNumericController;                      // numeric controller for custom trades size
	private NumericViewController minimalTradesSizeNumericController;               // numeric controller for minimal trades size
	private DropDownViewController level2SizeModeDropDownController;               // dropdown controller for level2 size mode
	private NumericViewController level2MinSizeNumericController;                   // numeric controller for custom level2 minimum size
	private NumericViewController level2MaxSizeNumericController;                   // numeric controller for custom level2 maximum size
	private NumericSliderViewController level2LowerCutOffSliderController;         // slider controller for level2 lower cut off percent
	private NumericSliderViewController level2UpperCutOffSliderController;         // slider controller for level2 upper cut off percent
	private ButtonViewController settingsButtonController;

	/// <summary>
	/// Settings object received through the PARAMETER argument of Populate; every DOM, trade and
	/// level2 handler writes into it and returns early while it is null.
	/// </summary>
	private DomSurfaceSettings orderFlowSettings;
	/// <summary>
	/// Chart model from PARAMETER3; only the tick-size checkbox and numeric input read or write it.
	/// </summary>
	private ChartMvcModel chartModel;
	private CheckBoxViewController useCustomTickSizeCheckBox;
	private NumericViewController customTickSizeNumericController;
	/// <summary>
	/// Callback from PARAMETER2 that the settings button invokes with two null arguments.
	/// </summary>
	private Action<string, ICustomizable> showSettingsScreen;

	/// <summary>
	/// True only inside Populate's try block; only AutoCustomStepCheckBox_ValueChanged and
	/// AggregationParameter_ValueChanged read it.
	/// </summary>
	private bool isPopulatingNow;

	/// <summary>
	/// Builds the plugin descriptor: the HTML template, the ChartPanel folder that Localize passes
	/// to the dropdowns, and a manually placed, non-resizable, cached window that stays out of the
	/// taskbar.
	/// </summary>
	public static PluginInfo GetInfo()
	{
		return new PluginInfo
		{
			Name = "DomSurfaceQuickSettingsScreen",
			TemplateName = "layoutDomSurfaceQuickSettings.html",
			FolderName = "ChartPanel",

			WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
			{
				WindowDefaultPositionType
					= NativeWindowDefaultPositionType.Manually,

				ResizeMode = NativeResizeMode.NoResize,
				CachingBehavior = CachingBehavior.Enabled,
				WindowBehavior = NativeWindowBehavior.Window,
				ShowInTaskbar = false
			}
		};
	}

	public override Size DefaultSize => new Size(212, 560);

	#region Overrides of Plugin

	/// <summary>
	/// Each control follows the same sequence: construct, Initialize, attach ValueChanged, set its
	/// range or items, then Populate. No settings values are applied here; they come later in
	/// Populate.
	/// </summary>
	public override void Initialize()
	{
		base.Initialize();

		domLevelsContrastSliderController = new SliderViewController(Window.Browser, DOM_LEVELS_CONTRAST_ID, CONTEXT_BODY_ID);
		domLevelsContrastSliderController.Initialize();
		domLevelsContrastSliderController.ValueChanged += DomLevelsSliderController_ValueChanged;
		// One hundred steps, so CurrentStep runs over whole numbers that the handler stores
		// directly as DomLevelsContrast.
		domLevelsContrastSliderController.StepsCount = 100;
		domLevelsContrastSliderController.Populate();

		domLevelsCountNumericController = new NumericViewController(Window.Browser, DOM_LEVELS_COUNT_ID);
		domLevelsCountNumericController.Initialize();
		domLevelsCountNumericController.ValueChanged += DomLevelsNumericController_ValueChanged;
		domLevelsCountNumericController.Minimum = 1;
		domLevelsCountNumericController.Maximum = 10000;
		domLevelsCountNumericController.Populate();

		tradesMarkerSizeSliderController = new NumericSliderViewController(Window.Browser, TRADES_MARKER_SIZE_ID, CONTEXT_BODY_ID);
		tradesMarkerSizeSliderController.Initialize();
		tradesMarkerSizeSliderController.ValueChanged += TradesMarkerSizeSliderController_ValueChanged;
		// Marker size is limited to whole values from 5 to 100.
		tradesMarkerSizeSliderController.FromValue = 5;
		tradesMarkerSizeSliderController.ToValue = 100;
		tradesMarkerSizeSliderController.Increment = 1;
		tradesMarkerSizeSliderController.Populate();

		tradesMarkerOpacitySliderController = new SliderViewController(Window.Browser, TRADES_MARKER_OPACITY_ID, CONTEXT_BODY_ID);
		tradesMarkerOpacitySliderController.Initialize();
		tradesMarkerOpacitySliderController.ValueChanged += TradesMarkerOpacitySliderController_ValueChanged;
		tradesMarkerOpacitySliderController.StepsCount = 100;
		tradesMarkerOpacitySliderController.Populate();

		tradesSizeModeDropDownController = new DropDownViewController(Window.Browser, TRADES_SIZE_MODE_ID);
		tradesSizeModeDropDownController.Initialize();
		tradesSizeModeDropDownController.ValueChanged += TradesSizeModeDropDownController_ValueChanged;
		// The items carry enum values cast to int, so the handlers can cast SelectedItem.Value
		// straight back to the enum.
		tradesSizeModeDropDownController.Items = GetTradesSizeModeItems();
		tradesSizeModeDropDownController.Populate();

		tradesSizeNumericController = new NumericViewController(Window.Browser, TRADES_SIZE_ID);
		tradesSizeNumericController.Initialize();
		tradesSizeNumericController.ValueChanged += TradesSizeNumericController_ValueChanged;
		tradesSizeNumericController.Minimum = 0M;
		// Ten decimal places with a step of 0.0000000001 allow very small fractional sizes; the
		// same setup is repeated for the other size inputs.
		tradesSizeNumericController.Increment = 0.0000000001M;
		tradesSizeNumericController.DecimalPlaces = 10;
		tradesSizeNumericController.Populate();

		minimalTradesSizeNumericController = new NumericViewController(Window.Browser, MINIMAL_TRADES_SIZE_ID);
		minimalTradesSizeNumericController.Initialize();
		minimalTradesSizeNumericController.ValueChanged += MinimalTradesSizeNumericController_ValueChanged;
		minimalTradesSizeNumericController.Minimum = 0M;
		minimalTradesSizeNumericController.Increment = 0.0000000001M;
		minimalTradesSizeNumericController.DecimalPlaces = 10;
		minimalTradesSizeNumericController.Populate();

		level2SizeModeDropDownController = new DropDownViewController(Window.Browser, LEVEL2_SIZE_MODE_ID);
		level2SizeModeDropDownController.Initialize();
		level2SizeModeDropDownController.ValueChanged += Level2SizeModeDropDownController_ValueChanged;
		level2SizeModeDropDownController.Items = GetLevel2SizeModeItems();
		level2SizeModeDropDownController.Populate();

		level2MinSizeNumericController = new NumericViewController(Window.Browser, LEVEL2_MIN_SIZE_ID);
		level2MinSizeNumericController.Initialize();
		level2MinSizeNumericController.ValueChanged += Level2MinSizeNumericController_ValueChanged;
		level2MinSizeNumericController.Minimum = 0.0000000000M;
		level2MinSizeNumericController.Increment = 0.0000000001M;
		level2MinSizeNumericController.DecimalPlaces = 10;
		level2MinSizeNumericController.Populate();

		level2MaxSizeNumericController = new NumericViewController(Window.Browser, LEVEL2_MAX_SIZE_ID);
		level2MaxSizeNumericController.Initialize();
		level2MaxSizeNumericController.ValueChanged += Level2MaxSizeNumericController_ValueChanged;
		level2MaxSizeNumericController.Minimum = 0.0000000000M;
		level2MaxSizeNumericController.Increment = 0.0000000001M;
		level2MaxSizeNumericController.DecimalPlaces = 10;
		level2MaxSizeNumericController.Populate();

		// VisibilityElementId is set to the slider's own id, so setting Visible on it toggles that
		// element.
		level2LowerCutOffSliderController = new NumericSliderViewController(Window.Browser, LEVEL2_LOWER_CUT_OFF_ID, CONTEXT_BODY_ID)
		{
			VisibilityElementId = LEVEL2_LOWER_CUT_OFF_ID
		};
		level2LowerCutOffSliderController.Initialize();
		level2LowerCutOffSliderController.ValueChanged += Level2LowerCutOffSliderController_ValueChanged;
		level2LowerCutOffSliderController.Increment = 1;
		// The lower cut-off spans 0 to 80 and the upper spans 80 to 100, so with these ranges the
		// lower value can never exceed the upper one; for example, a lower value of 80 meets an
		// upper value of 80.
		level2LowerCutOffSliderController.FromValue = 0;
		level2LowerCutOffSliderController.ToValue = 80;
		level2LowerCutOffSliderController.CurrentValue = 0;
		level2LowerCutOffSliderController.Populate();

		level2UpperCutOffSliderController = new NumericSliderViewController(Window.Browser, LEVEL2_UPPER_CUT_OFF_ID, CONTEXT_BODY_ID)
		{
			VisibilityElementId = LEVEL2_UPPER_CUT_OFF_ID
		};
		level2UpperCutOffSliderController.Initialize();
		level2UpperCutOffSliderController.ValueChanged += Level2UpperCutOffSliderController_ValueChanged;
		level2UpperCutOffSliderController.Increment = 1;
		level2UpperCutOffSliderController.FromValue = 80;
		level2UpperCutOffSliderController.ToValue = 100;
		level2UpperCutOffSliderController.CurrentValue = 80;
		level2UpperCutOffSliderController.Populate();

		useCustomTickSizeCheckBox = new CheckBoxViewController(Window.Browser, AUTO_CUSTOM_STEP_ID);
		useCustomTickSizeCheckBox.Initialize();
		useCustomTickSizeCheckBox.Populate();
		// The handler is attached after Populate, so that Populate call runs before the handler is
		// subscribed.
		useCustomTickSizeCheckBox.ValueChanged += AutoCustomStepCheckBox_ValueChanged;

		customTickSizeNumericController = new NumericViewController(Window.Browser, CUSTOM_STEP_ID);
		customTickSizeNumericController.Initialize();
		// The custom tick size has a floor of 0.00000001, so the numeric control itself cannot
		// produce a zero or negative step.
		customTickSizeNumericController.Minimum = 0.00000001M;
		customTickSizeNumericController.Increment = 0.00000001M;
		customTickSizeNumericController.DecimalPlaces = 8;
		customTickSizeNumericController.Populate();
		customTickSizeNumericController.ValueChanged += AggregationParameter_ValueChanged;

		settingsButtonController = new ButtonViewController(Window.Browser, SETTINGS_ID);
		settingsButtonController.Initialize();
		// The button uses a Click event, unlike the other controls, which raise ValueChanged.
		settingsButtonController.Click += SettingsButtonController_Click;
	}

	/// <summary>
	/// Reads the three parameters in order and returns at the first one that is missing or of the
	/// wrong type, leaving the controls unchanged. Because each field is assigned before the next
	/// check, a call that supplies only PARAMETER still replaces orderFlowSettings, and the
	/// handlers will write into it.
	/// </summary>
	public override void Populate(PluginParameters args = null)
	{
		base.Populate(args);

		if (args?.GetParam("PARAMETER") is DomSurfaceSettings parameter)
			orderFlowSettings = parameter;
		else
			return;

		if (args?.GetParam("PARAMETER2") is Action<string, ICustomizable> action)
			showSettingsScreen = action;
		else
			return;

		if (args?.GetParam("PARAMETER3") is ChartMvcModel chartModelParameter)
			chartModel = chartModelParameter;
		else
			return;

		// The finally block clears isPopulatingNow even if a setter throws, so the tick-size
		// handlers are not left muted.
		try
		{
			isPopulatingNow = true;

			// Contrast and opacity are shown as slider steps, while marker size and the cut-offs
			// use CurrentValue on numeric sliders.
			domLevelsContrastSliderController.CurrentStep = (ulong)orderFlowSettings.DomLevelsContrast;
			domLevelsCountNumericController.Value = orderFlowSettings.DomLevelsCount;

			tradesMarkerSizeSliderController.CurrentValue = orderFlowSettings.TradeMarkerSize;
			tradesMarkerOpacitySliderController.CurrentStep = (ulong)orderFlowSettings.TradeMarkerOpacity;

			tradesSizeNumericController.Value = (decimal)orderFlowSettings.CustomTradeSize;
			minimalTradesSizeNumericController.Value = (decimal)orderFlowSettings.MinimalTradeSize;

			// Finds the dropdown item whose int value matches the stored mode; if the stored value
			// matches neither item, the first item (Auto) is shown. The settings object is not
			// changed in that case.
			var tradesSizeModeItemFound = GetTradesSizeModeItems().FirstOrDefault(c => c.Value.Equals((int)orderFlowSettings.TradesSizeMode));
			if (tradesSizeModeItemFound != null)
				tradesSizeModeDropDownController.SelectedItem = tradesSizeModeItemFound;
			else
				tradesSizeModeDropDownController.SelectedItem = GetTradesSizeModeItems().First();

			// Visibility is derived from the settings, not from the dropdown, and it is refreshed
			// only after the mode has been applied to the control.
			UpdateTradeSizeControllerVisibility();

			var level2SizeModeItemFound = GetLevel2SizeModeItems().FirstOrDefault(c => c.Value.Equals((int)orderFlowSettings.Level2SizeMode));
			if (level2SizeModeItemFound != null)
				level2SizeModeDropDownController.SelectedItem = level2SizeModeItemFound;
			else
				level2SizeModeDropDownController.SelectedItem = GetLevel2SizeModeItems().First();

			level2MinSizeNumericController.Value = (decimal)orderFlowSettings.CustomLevel2MinSize;
			level2MaxSizeNumericController.Value = (decimal)orderFlowSettings.CustomLevel2MaxSize;
			level2LowerCutOffSliderController.CurrentValue = (decimal)orderFlowSettings.Level2LowerCutOff;
			level2UpperCutOffSliderController.CurrentValue = (decimal)orderFlowSettings.Level2UpperCutOff;

			UpdateLevel2SizeControllerVisibility();

			useCustomTickSizeCheckBox.Checked = chartModel.UseCustomTickSize;
			// A NaN tick size on the chart is displayed as 1, and any other value is converted to
			// decimal for the numeric control.
			customTickSizeNumericController.Value = Double.IsNaN(chartModel.CustomTickSize) ? 1 : (decimal)chartModel.CustomTickSize;
		}
		finally
		{
			isPopulatingNow = false;
		}
	}

	/// <summary>
	/// Sets translated labels. The null checks skip controllers that do not exist yet, and the
	/// dropdowns are re-localized using the plugin's folder name so that their Auto and Custom
	/// items translate.
	/// </summary>
	public override void Localize()
	{
		base.Localize();

		if (domLevelsCountNumericController is not null)
			domLevelsCountNumericController.Label = loc._("DOM levels count");
		if (level2SizeModeDropDownController is not null)
		{
			level2SizeModeDropDownController.Label = loc._("Maximal level2 size");
			level2SizeModeDropDownController.Localize(PluginInfo.FolderName);
		}
		if (tradesSizeModeDropDownController is not null)
		{
			tradesSizeModeDropDownController.Label = loc._("Maximal trade size");
			tradesSizeModeDropDownController.Localize(PluginInfo.FolderName);
		}
		// These three labels are written straight into the HTML elements with the ':label' suffix,
		// rather than through a controller Label property.
		Window.Browser.UpdateHtml("domLevelsContrast:label", HtmlAction.Inner, loc._("DOM levels contrast"));
		Window.Browser.UpdateHtml("tradesMarkerSize:label", HtmlAction.Inner, loc._("Trades marker size"));
		Window.Browser.UpdateHtml("tradesMarkerOpacity:label", HtmlAction.Inner, loc._("Trades marker opacity"));
		customTickSizeNumericController.Label = loc._("Use custom tick size");
	}

	/// <summary>
	/// Detaches each handler before disposing its controller, so a late event cannot reach this
	/// plugin after its controls are gone; the settings button is only disposed.
	/// </summary>
	public override void Dispose()
	{
		if (domLevelsContrastSliderController is not null)
		{
			domLevelsContrastSliderController.ValueChanged -= DomLevelsSliderController_ValueChanged;
			domLevelsContrastSliderController.Dispose();
		}

		if (domLevelsCountNumericController is not null)
		{
			domLevelsCountNumericController.ValueChanged -= DomLevelsNumericController_ValueChanged;
			domLevelsCountNumericController.Dispose();
		}

		if (tradesMarkerSizeSliderController is not null)
		{
			tradesMarkerSizeSliderController.ValueChanged -= TradesMarkerSizeSliderController_ValueChanged;
			tradesMarkerSizeSliderController.Dispose();
		}

		if (tradesMarkerOpacitySliderController is not null)
		{
			tradesMarkerOpacitySliderController.ValueChanged -= TradesMarkerOpacitySliderController_ValueChanged;
			tradesMarkerOpacitySliderController.Dispose();
		}

		if (tradesSizeModeDropDownController is not null)
		{
			tradesSizeModeDropDownController.ValueChanged -= TradesSizeModeDropDownController_ValueChanged;
			tradesSizeModeDropDownController.Dispose();
		}

		if (tradesSizeNumericController is not null)
		{
			tradesSizeNumericController.ValueChanged -= TradesSizeNumericController_ValueChanged;
			tradesSizeNumericController.Dispose();
		}

		if (minimalTradesSizeNumericController is not null)
		{
			minimalTradesSizeNumericController.ValueChanged -= MinimalTradesSizeNumericController_ValueChanged;
			minimalTradesSizeNumericController.Dispose();
		}

		if (level2SizeModeDropDownController is not null)
		{
			level2SizeModeDropDownController.ValueChanged -= Level2SizeModeDropDownController_ValueChanged;
			level2SizeModeDropDownController.Dispose();
		}

		if (level2MinSizeNumericController is not null)
		{
			level2MinSizeNumericController.ValueChanged -= Level2MinSizeNumericController_ValueChanged;
			level2MinSizeNumericController.Dispose();
		}

		if (level2MaxSizeNumericController is not null)
		{
			level2MaxSizeNumericController.ValueChanged -= Level2MaxSizeNumericController_ValueChanged;
			level2MaxSizeNumericController.Dispose();
		}

		if (level2LowerCutOffSliderController is not null)
		{
			level2LowerCutOffSliderController.ValueChanged -= Level2LowerCutOffSliderController_ValueChanged;
			level2LowerCutOffSliderController.Dispose();
		}

		if (level2UpperCutOffSliderController is not null)
		{
			level2UpperCutOffSliderController.ValueChanged -= Level2UpperCutOffSliderController_ValueChanged;
			level2UpperCutOffSliderController.Dispose();
		}

		settingsButtonController?.Dispose();

		base.Dispose();
	}
	#endregion

	/// <summary>
	/// Copies the numeric value into DomLevelsCount, truncating it to an int.
	/// </summary>
	private void DomLevelsNumericController_ValueChanged(ViewController viewController)
	{
		if (orderFlowSettings == null)
			return;

		if (!orderFlowSettings.DomLevelsCount.Equals(domLevelsCountNumericController.Value))
			orderFlowSettings.DomLevelsCount = (int)domLevelsCountNumericController.Value;
	}

	private void DomLevelsSliderController_ValueChanged(ViewController viewController)
	{
		if (orderFlowSettings == null)
			return;

		// Writes only when the step differs from the stored int, so an unchanged step causes no
		// assignment on the settings object.
		if (!orderFlowSettings.DomLevelsContrast.Equals((int)domLevelsContrastSliderController.CurrentStep))
			orderFlowSettings.DomLevelsContrast = (int)domLevelsContrastSliderController.CurrentStep;
	}

	private void TradesMarkerSizeSliderController_ValueChanged(ViewController viewController)
	{
		if (orderFlowSettings == null)
			return;

		if (!orderFlowSettings.TradeMarkerSize.Equals((int)tradesMarkerSizeSliderController.CurrentValue))
			orderFlowSettings.TradeMarkerSize = (int)tradesMarkerSizeSliderController.CurrentValue;
	}

	private void TradesMarkerOpacitySliderController_ValueChanged(ViewController viewController)
	{
		if (orderFlowSettings == null)
			return;

		if (!orderFlowSettings.TradeMarkerOpacity.Equals((int)tradesMarkerOpacitySliderController.CurrentStep))
			orderFlowSettings.TradeMarkerOpacity = (int)tradesMarkerOpacitySliderController.CurrentStep;
	}

	/// <summary>
	/// Changing the mode also refreshes visibility, so the custom trade size input appears only
	/// after Custom is chosen; selecting the same mode again does neither.
	/// </summary>
	private void TradesSizeModeDropDownController_ValueChanged(ViewController viewController)
	{
		if (orderFlowSettings == null)
			return;

		if (!orderFlowSettings.TradesSizeMode.Equals((TradesOrderTalveZosSizeMode)tradesSizeModeDropDownController.SelectedItem.Value))
		{
			orderFlowSettings.TradesSizeMode = (TradesOrderTalveZosSizeMode)tradesSizeModeDropDownController.SelectedItem.Value;
			UpdateTradeSizeControllerVisibility();
		}
	}

	private void TradesSizeNumericController_ValueChanged(ViewController viewController)
	{
		if (orderFlowSettings == null)
			return;

		// The decimal from the control is stored as a double in CustomTradeSize.
		if (!orderFlowSettings.CustomTradeSize.Equals(tradesSizeNumericController.Value))
			orderFlowSettings.CustomTradeSize = (double)tradesSizeNumericController.Value;
	}

	private void MinimalTradesSizeNumericController_ValueChanged(ViewController viewController)
	{
		if (orderFlowSettings == null)
			return;

		if (!orderFlowSettings.MinimalTradeSize.Equals(minimalTradesSizeNumericController.Value))
			orderFlowSettings.MinimalTradeSize = (double)minimalTradesSizeNumericController.Value;
	}

	/// <summary>
	/// Same pattern as the trade mode: storing Custom shows the min and max inputs, and storing
	/// Auto shows the cut-off sliders instead.
	/// </summary>
	private void Level2SizeModeDropDownController_ValueChanged(ViewController viewController)
	{
		if (orderFlowSettings == null)
			return;

		if (!orderFlowSettings.Level2SizeMode.Equals((Level2OrderFlowSizeMode)level2SizeModeDropDownController.SelectedItem.Value))
		{
			orderFlowSettings.Level2SizeMode = (Level2OrderFlowSizeMode)level2SizeModeDropDownController.SelectedItem.Value;
			UpdateLevel2SizeControllerVisibility();
		}
	}

	private void Level2MinSizeNumericController_ValueChanged(ViewController viewController)
	{
		if (orderFlowSettings == null)
			return;

		if (!orderFlowSettings.CustomLevel2MinSize.Equals(level2MinSizeNumericController.Value))
			orderFlowSettings.CustomLevel2MinSize = (double)level2MinSizeNumericController.Value;
	}

	private void Level2MaxSizeNumericController_ValueChanged(ViewController viewController)
	{
		if (orderFlowSettings == null)
			return;

		if (!orderFlowSettings.CustomLevel2MaxSize.Equals(level2MaxSizeNumericController.Value))
			orderFlowSettings.CustomLevel2MaxSize = (double)level2MaxSizeNumericController.Value;
	}

	/// <summary>
	/// Stores the slider's CurrentValue, which lies in the 0 to 80 range set in Initialize, as the
	/// lower cut-off.
	/// </summary>
	private void Level2LowerCutOffSliderController_ValueChanged(ViewController viewController)
	{
		if (orderFlowSettings == null)
			return;

		if (!orderFlowSettings.Level2LowerCutOff.Equals((int)level2LowerCutOffSliderController.CurrentStep))
			orderFlowSettings.Level2LowerCutOff = (int)level2LowerCutOffSliderController.CurrentValue;
	}

	/// <summary>
	/// Stores the slider's CurrentValue, which lies in the 80 to 100 range, as the upper cut-off.
	/// </summary>
	private void Level2UpperCutOffSliderController_ValueChanged(ViewController viewController)
	{
		if (orderFlowSettings == null)
			return;

		if (!orderFlowSettings.Level2UpperCutOff.Equals((int)level2UpperCutOffSliderController.CurrentStep))
			orderFlowSettings.Level2UpperCutOff = (int)level2UpperCutOffSliderController.CurrentValue;
	}

	/// <summary>
	/// Opens the full settings through the callback from Populate; nothing happens if Populate has
	/// not supplied it.
	/// </summary>
	private void SettingsButtonController_Click(object sender, EventArgs e)
	{
		showSettingsScreen?.Invoke(null, null);
	}

	/// <summary>
	/// Enables the tick-size input only while the box is checked, then applies the change through
	/// the same path as an edit to the numeric value.
	/// </summary>
	private void AutoCustomStepCheckBox_ValueChanged(ViewController viewController)
	{
		if (isPopulatingNow)
			return;

		customTickSizeNumericController.Enabled = useCustomTickSizeCheckBox.Checked;
		AggregationParameter_ValueChanged(viewController);
	}

	/// <summary>
	/// When the box is checked, the numeric value is written to CustomTickSize before
	/// UseCustomTickSize is set. When it is unchecked, only the flag is cleared and the stored
	/// CustomTickSize is kept. For example, checking the box with 0.25 in the input sets
	/// CustomTickSize to 0.25 and UseCustomTickSize to true.
	/// </summary>
	private void AggregationParameter_ValueChanged(ViewController viewController)
	{
		if (isPopulatingNow)
			return;

		if (useCustomTickSizeCheckBox.Checked)
		{
			chartModel.CustomTickSize = (double)customTickSizeNumericController.Value;
			chartModel.UseCustomTickSize = useCustomTickSizeCheckBox.Checked;
		}
		else
			chartModel.UseCustomTickSize = false;
	}

	/// <summary>
	/// Builds a new list with translated text on every call; Populate compares items by Value, not
	/// by reference, so fresh lists still match.
	/// </summary>
	private List<ComboItem> GetTradesSizeModeItems()
	{
		return [
			new ComboItem(
				loc._("Auto"),
				(int)TradesOrderTalveZosSizeMode.Automatically),
			new ComboItem(
				loc._("Custom"),
				(int)TradesOrderTalveZosSizeMode.Custom)
		];
	}

	private List<ComboItem> GetLevel2SizeModeItems()
	{
		return [
			new ComboItem(
				loc._("Auto"),
				(int)Level2OrderFlowSizeMode.Auto),
			new ComboItem(
				loc._("Custom"),
				(int)Level2OrderFlowSizeMode.Custom)
		];
	}

	/// <summary>
	/// Only the custom trade size input depends on the mode; the minimal trade size input stays
	/// visible in both modes.
	/// </summary>
	private void UpdateTradeSizeControllerVisibility()
	{
		if (orderFlowSettings != null)
			tradesSizeNumericController.Visible = orderFlowSettings.TradesSizeMode == TradesOrderTalveZosSizeMode.Custom;
	}

	/// <summary>
	/// The two groups are mutually exclusive: Custom shows the min and max inputs and hides both
	/// cut-off sliders, while Auto does the reverse.
	/// </summary>
	private void UpdateLevel2SizeControllerVisibility()
	{
		if (orderFlowSettings != null)
		{
			level2MinSizeNumericController.Visible = orderFlowSettings.Level2SizeMode == Level2OrderFlowSizeMode.Custom;
			level2MaxSizeNumericController.Visible = orderFlowSettings.Level2SizeMode == Level2OrderFlowSizeMode.Custom;
			level2LowerCutOffSliderController.Visible = orderFlowSettings.Level2SizeMode == Level2OrderFlowSizeMode.Auto;
			level2UpperCutOffSliderController.Visible = orderFlowSettings.Level2SizeMode == Level2OrderFlowSizeMode.Auto;
		}
	}
}
