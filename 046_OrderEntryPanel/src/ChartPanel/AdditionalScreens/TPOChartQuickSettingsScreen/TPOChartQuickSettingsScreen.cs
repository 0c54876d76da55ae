namespace ChartPanel.AdditionalScreens.TPOChartQuickSettingsScreen
{
    using global::ChartPanel.AdditionalScreens.MarketProfileQuickSettingsScreen;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

    public class TPOChartQuickSettingsScreen : Plugin
    {
        /// <summary>
        /// quick settings window's name
        /// </summary>
        public const string QUICK_SCREEN_NAME = "TPOChartQuickScreen";

        /// <summary>
        /// profile aggregation panel base id
        /// </summary>
        private const string LIST_AGGREGATION_ID = "aggregationList";

        /// <summary>
        /// profile style panel base id
        /// </summary>
        private const string LIST_STYLE_ID = "styleList";

        /// <summary>
        /// profile volume analysis panel base id
        /// </summary>
        private const string LIST_VOLUMEANALYSIS_ID = "volumeAnalysisList";

        #region Aggregation

        /// <summary>
        /// numeric build from koef html id
        /// </summary>
        private const string BUILDFROM_KOEF_ID = "buildFromKoef";

        /// <summary>
        /// numeric profile koef html id
        /// </summary>
        private const string PROFILE_KOEF_ID = "profileKoef";

        /// <summary>
        /// auto set custom step html id
        /// </summary>
        private const string AUTO_CUSTOM_STEP_ID = "autocustomstep";

        /// <summary>
        /// numeric custom step html id
        /// </summary>
        private const string CUSTOM_STEP_ID = "customStep";

        /// <summary>
        /// all aggregation settings button html id
        /// </summary>
        private const string AGGREGATION_SETTINGS_ID = "aggregationSettings";

        #endregion

        #region Style

        /// <summary>
        /// all style settings button html id
        /// </summary>        
        private const string STYLE_SETTINGS_ID = "styleSettings";

        #endregion

        #region Volume analysis

        /// <summary>
        /// all volume analysis settings button html id
        /// </summary>
        private const string VOLUMEANALYSIS_SETTINGS_ID = "volumeAnalysisSettings";

        #endregion

        /// <summary>
        /// settings apply button html id
        /// </summary>
        private const string APPLY_SETTINGS_ID = "applySettings";

        /// <summary>
        /// settings apply panel html id
        /// </summary>
        private const string APPLY_SETTINGS_PANEL_ID = "applySettingsPanel";

        /// <summary>
        /// drop down build from base period html id
        /// </summary>
        private const string BUILDFROM_BASEPERIOD_ID = "buildFromBasePeriod";

        /// <summary>
        /// drop down profile base period html id
        /// </summary>
        private const string PROFILE_BASEPERIOD_ID = "profileBasePeriod";

        /// <summary>
        /// drop down history range html id
        /// </summary>
        private const string HISTORYRANGE_ID = "historyRange";

        /// <summary>
        /// drop down style html id
        /// </summary>
        private const string STYLE_ID = "style";

        /// <summary>
        /// drop down display style html id
        /// </summary>
        private const string DISPLAY_STYLE_ID = "displayStyle";

        /// <summary>
        /// drop down coloring mode html id
        /// </summary>
        private const string COLORING_MODE_ID = "coloringMode";

        /// <summary>
        /// drop down poc type html id
        /// </summary>
        private const string POC_TYPE_ID = "poctype";

        /// <summary>
        /// initial balance checkbox html id
        /// </summary>
        private const string INITIALBALANCE_ID = "initialbalance";

        /// <summary>
        /// singles checkbox html id
        /// </summary>
        private const string SINGLES_ID = "singles";

        /// <summary>
        /// midpoint checkbox html id
        /// </summary>
        private const string MIDPOINT_ID = "midpoint";

        /// <summary>
        /// value area checkbox html id
        /// </summary>
        private const string VALUE_AREA_ID = "valuearea";

        /// <summary>
        /// volume profile value area checkbox html id
        /// </summary>
        private const string VA_VALUEAREA_ID = "vavaluearea";

        /// <summary>
        /// volume profile poc checkbox html id
        /// </summary>
        private const string VA_POC_ID = "vapoc";

        /// <summary>
        /// volume profile show box html id
        /// </summary>
        private const string VA_SHOW_ID = "vashow";

        /// <summary>
        /// volume profile data type drop down html id
        /// </summary>
        private const string VA_DATATYPE_ID = "vadatatype";

        /// <summary>
        /// volume profile position drop down html id
        /// </summary>
        private const string VA_POSITION_ID = "vaposition";

        /// <summary>
        /// fixed ratio check box html id
        /// </summary>
        private const string FIXEDRATIO_ID = "fixedratio";

        /// <summary>
        /// warning notification label container panel id
        /// </summary>
        private const string NOTIFICATION_PANEL_ID = "notificationPanel";

        /// <summary>
        /// warning notification label html id
        /// </summary>
        private const string NOTIFICATION_LABEL_ID = "notificationLabel";

        /// <summary>
        /// chart
        /// </summary>
        private TPOChart chart;

        #region Controllers

        /// <summary>
        /// all aggregation settings button controller
        /// </summary>
        private ButtonViewController settingsAggregationButtonController;

        /// <summary>
        /// all style settings button controller
        /// </summary>
        private ButtonViewController settingsStyleButtonController;

        /// <summary>
        /// all volume analysis settings button controller
        /// </summary>
        private ButtonViewController settingsVolumeAnalysisButtonController;

        /// <summary>
        /// aggregation settings apply button controller
        /// </summary>
        private ButtonViewController applyAggregationSettingsButtonController;

        /// <summary>
        /// numeric aggregation's build from koef controller
        /// </summary>
        private NumericViewController buildFromKoefNumericController;

        /// <summary>
        /// numeric profile koef controller
        /// </summary>
        private NumericViewController profileKoefNumericController;

        /// <summary>
        /// numeric custom step controller
        /// </summary>
        private NumericViewController customStepNumericController;

        /// <summary>
        /// build from base period drop down list controller
        /// </summary>
        private DropDownViewController buildFromBasePeriodDropDownController;

        /// <summary>
        /// profile base period drop down list controller
        /// </summary>
        private DropDownViewController profileBasePeriodDropDownController;

        /// <summary>
        /// history range drop down list controller
        /// </summary>
        private DropDownViewController historyRangeDropDownController;

        /// <summary>
        /// chart drawing type drop down list controller
        /// </summary>
        private DropDownViewController styleDropDownController;

        /// <summary>
        /// display style drop down list controller
        /// </summary>
        private DropDownViewController displayStyleDropDownController;

        /// <summary>
        /// coloring mode drop down list controller
        /// </summary>
        private DropDownViewController coloringModeDropDownController;

        /// <summary>
        /// poc type drop down list controller
        /// </summary>
        private DropDownViewController poctypeDropDownController;

        /// <summary>
        /// initial balance check box controller
        /// </summary>
        private CheckBoxViewController initialBalanceCheckBox;

        /// <summary>
        /// midpoint check box controller
        /// </summary>
        private CheckBoxViewController midpointCheckBox;

        /// <summary>
        /// value area check box controller
        /// </summary>
        private CheckBoxViewController valueAreaCheckBox;

        /// <summary>
        /// volume profile value area check box controller
        /// </summary>
        private CheckBoxViewController vaValueAreaCheckBox;

        /// <summary>
        /// volume profile poc check box controller
        /// </summary>
        private CheckBoxViewController vaPocCheckBox;

        /// <summary>
        /// volume profile show check box controller
        /// </summary>
        private CheckBoxViewController vaShowBox;

        /// <summary>
        /// auto custom step setter checkBox controller
        /// </summary>
        private CheckBoxViewController autoCustomStepCheckBox;

        /// <summary>
        /// fixed ratio check box
        /// </summary>
        private CheckBoxViewController fixedRatioCheckBox;

        /// <summary>
        /// volume profile data type drop down list controller
        /// </summary>
        private DropDownViewController vaDataTypeDropDownController;

        #endregion

        /// <summary>
        /// chart settings
        /// </summary>
        private TPOChartSettings tpoChartSettings;

        /// <summary>
        /// show settings form
        /// </summary>
        private Action<string, ICustomizable> showSettingsScreen;

        /// <summary>
        /// screen type
        /// </summary>
        private TPOChartQuickSettingsScreenType type;

        /// <summary>
        /// is settings to apply
        /// </summary>
        private bool haveSettingsToApply;

        /// <summary>
        /// quick settings screen type
        /// </summary>
        public TPOChartQuickSettingsScreenType Type
        {
            get => type;
            set
            {
                type = value;
                // Exactly one of the three groups is visible at a time. A value not covered by
                // these cases leaves the visibility unchanged.
                switch (type)
                {
                    case TPOChartQuickSettingsScreenType.Aggregation:
                        Window.Browser.UpdateHtml(LIST_AGGREGATION_ID, HtmlAction.Show, "true");
                        Window.Browser.UpdateHtml(LIST_STYLE_ID, HtmlAction.Show, "false");
                        Window.Browser.UpdateHtml(LIST_VOLUMEANALYSIS_ID, HtmlAction.Show, "false");
                        break;
                    case TPOChartQuickSettingsScreenType.Style:
                        Window.Browser.UpdateHtml(LIST_AGGREGATION_ID, HtmlAction.Show, "false");
                        Window.Browser.UpdateHtml(LIST_STYLE_ID, HtmlAction.Show, "true");
                        Window.Browser.UpdateHtml(LIST_VOLUMEANALYSIS_ID, HtmlAction.Show, "false");
                        break;
                    case TPOChartQuickSettingsScreenType.VolumeAnalysis:
                        Window.Browser.UpdateHtml(LIST_AGGREGATION_ID, HtmlAction.Show, "false");
                        Window.Browser.UpdateHtml(LIST_STYLE_ID, HtmlAction.Show, "false");
                        Window.Browser.UpdateHtml(LIST_VOLUMEANALYSIS_ID, HtmlAction.Show, "true");
                        break;
                }
            }
        }

        /// <summary>
        /// show or hide quick aggregation settings buttons
        /// </summary>
        public bool HaveSettingsToApply
        {
            get => haveSettingsToApply;
            set
            {
                haveSettingsToApply = value;
                if (haveSettingsToApply == true)
                    Window.Browser.UpdateHtml(APPLY_SETTINGS_PANEL_ID, HtmlAction.AddClass, "show");
                else
                    Window.Browser.UpdateHtml(APPLY_SETTINGS_PANEL_ID, HtmlAction.RemoveClass, "show");
                // The aggregation "All settings" button is hidden while there are unapplied
                // aggregation values, so the apply panel replaces it.
                settingsAggregationButtonController.Visible = !HaveSettingsToApply;
            }
        }

        /// <summary>
        /// get plugin info delegate
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = QUICK_SCREEN_NAME,
                TemplateName = "layoutProfileQuickSettings.html",
                FolderName = "ChartPanel",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.ParentDialogCenter,
                    ResizeMode = NativeResizeMode.NoResize,
                    CachingBehavior = CachingBehavior.AlwaysCacheLocal,
                    WindowBehavior = NativeWindowBehavior.ModalWindow,
                    ShowInTaskbar = false,
                }
            };
        }

        /// <summary>
        /// default size
        /// </summary>
        public override Size DefaultSize => new(216, 473);

        /// <summary>
        /// initializer implementation
        /// </summary>
        public override void Initialize()
        {
            // Every controller below binds to an element id in the page template, so base
            // initialization has to create the window's browser first.
            base.Initialize();

            settingsAggregationButtonController = new ButtonViewController(Window.Browser, AGGREGATION_SETTINGS_ID);
            settingsAggregationButtonController.Initialize();
            settingsAggregationButtonController.Click += SettingsButtonController_Click;

            settingsStyleButtonController = new ButtonViewController(Window.Browser, STYLE_SETTINGS_ID);
            settingsStyleButtonController.Initialize();
            settingsStyleButtonController.Click += SettingsButtonController_Click;

            settingsVolumeAnalysisButtonController = new ButtonViewController(Window.Browser, VOLUMEANALYSIS_SETTINGS_ID);
            settingsVolumeAnalysisButtonController.Initialize();
            settingsVolumeAnalysisButtonController.Click += SettingsButtonController_Click;

            applyAggregationSettingsButtonController = new ButtonViewController(Window.Browser, APPLY_SETTINGS_ID);
            applyAggregationSettingsButtonController.Initialize();
            applyAggregationSettingsButtonController.Click += ApplyAggregationSettingsButtonController_Click;

            buildFromKoefNumericController = new NumericViewController(Window.Browser, BUILDFROM_KOEF_ID);
            buildFromKoefNumericController.Initialize();
            // Ranges for the numeric inputs: build-from is 1 to 10000, profile is 1 to 1000, and
            // the custom step is 1 to 10000 ticks.
            buildFromKoefNumericController.Minimum = 1;
            buildFromKoefNumericController.Maximum = 10000;
            buildFromKoefNumericController.Populate();
            buildFromKoefNumericController.ValueChanged += AggregationParameter_ValueChanged;

            profileKoefNumericController = new NumericViewController(Window.Browser, PROFILE_KOEF_ID);
            profileKoefNumericController.Initialize();
            profileKoefNumericController.Minimum = 1;
            profileKoefNumericController.Maximum = 1000;
            profileKoefNumericController.Populate();
            profileKoefNumericController.ValueChanged += AggregationParameter_ValueChanged;

            customStepNumericController = new NumericViewController(Window.Browser, CUSTOM_STEP_ID);
            customStepNumericController.Initialize();
            customStepNumericController.Minimum = 1;
            customStepNumericController.Maximum = 10000;
            customStepNumericController.Populate();
            customStepNumericController.ValueChanged += AggregationParameter_ValueChanged;

            buildFromBasePeriodDropDownController = new DropDownViewController(Window.Browser, BUILDFROM_BASEPERIOD_ID);
            buildFromBasePeriodDropDownController.Initialize();
            // Both period lists are built from GetBasePeriods, so they always hold the same six
            // periods in the same order.
            buildFromBasePeriodDropDownController.Items = GetBasePeriods();
            buildFromBasePeriodDropDownController.Populate();
            buildFromBasePeriodDropDownController.ValueChanged += AggregationParameter_ValueChanged;

            profileBasePeriodDropDownController = new DropDownViewController(Window.Browser, PROFILE_BASEPERIOD_ID);
            profileBasePeriodDropDownController.Initialize();
            profileBasePeriodDropDownController.Items = GetBasePeriods();
            profileBasePeriodDropDownController.Populate();
            profileBasePeriodDropDownController.ValueChanged += AggregationParameter_ValueChanged;

            historyRangeDropDownController = new DropDownViewController(Window.Browser, HISTORYRANGE_ID);
            historyRangeDropDownController.Initialize();
            historyRangeDropDownController.Populate();
            historyRangeDropDownController.ValueChanged += AggregationParameter_ValueChanged;

            styleDropDownController = new DropDownViewController(Window.Browser, STYLE_ID);
            styleDropDownController.Initialize();
            styleDropDownController.Populate();
            styleDropDownController.ValueChanged += StyleDropDownController_ValueChanged;

            displayStyleDropDownController = new DropDownViewController(Window.Browser, DISPLAY_STYLE_ID);
            displayStyleDropDownController.Initialize();
            displayStyleDropDownController.Items = GetDisplayStyles();
            // Here the handler is attached before Populate, while the checkboxes below attach
            // theirs after Populate. Either way, the handlers do nothing while tpoChartSettings is
            // null.
            displayStyleDropDownController.ValueChanged += DisplayStyleDropDownController_ValueChanged;
            displayStyleDropDownController.Populate();

            coloringModeDropDownController = new DropDownViewController(Window.Browser, COLORING_MODE_ID);
            coloringModeDropDownController.Initialize();
            coloringModeDropDownController.Items = GetColoringModes();
            coloringModeDropDownController.ValueChanged += ColoringModeDropDownController_ValueChanged;
            coloringModeDropDownController.Populate();

            poctypeDropDownController = new DropDownViewController(Window.Browser, POC_TYPE_ID);
            poctypeDropDownController.Initialize();
            poctypeDropDownController.Items = GetPOCTypes();
            poctypeDropDownController.ValueChanged += POCTypeDropDownController_ValueChanged;
            poctypeDropDownController.Populate();

            initialBalanceCheckBox = new CheckBoxViewController(Window.Browser, INITIALBALANCE_ID);
            initialBalanceCheckBox.Initialize();
            initialBalanceCheckBox.Populate();
            initialBalanceCheckBox.ValueChanged += InitialBalanceCheckbox_ValueChanged;

            fixedRatioCheckBox = new CheckBoxViewController(Window.Browser, FIXEDRATIO_ID);
            fixedRatioCheckBox.Initialize();
            fixedRatioCheckBox.Populate();
            fixedRatioCheckBox.ValueChanged += FixedRatioCheckbox_ValueChanged;

            midpointCheckBox = new CheckBoxViewController(Window.Browser, MIDPOINT_ID);
            midpointCheckBox.Initialize();
            midpointCheckBox.Populate();
            midpointCheckBox.ValueChanged += MidpointCheckBox_ValueChanged;

            valueAreaCheckBox = new CheckBoxViewController(Window.Browser, VALUE_AREA_ID);
            valueAreaCheckBox.Initialize();
            valueAreaCheckBox.Populate();
            valueAreaCheckBox.ValueChanged += ValueAreaCheckBox_ValueChanged;

            vaValueAreaCheckBox = new CheckBoxViewController(Window.Browser, VA_VALUEAREA_ID);
            vaValueAreaCheckBox.Initialize();
            vaValueAreaCheckBox.Populate();
            vaValueAreaCheckBox.ValueChanged += VaValueAreaCheckBox_ValueChanged;

            vaPocCheckBox = new CheckBoxViewController(Window.Browser, VA_POC_ID);
            vaPocCheckBox.Initialize();
            vaPocCheckBox.Populate();
            vaPocCheckBox.ValueChanged += VaPocCheckBox_ValueChanged;

            vaShowBox = new CheckBoxViewController(Window.Browser, VA_SHOW_ID);
            vaShowBox.Initialize();
            vaShowBox.Populate();
            vaShowBox.ValueChanged += VaShowBox_ValueChanged;

            autoCustomStepCheckBox = new CheckBoxViewController(Window.Browser, AUTO_CUSTOM_STEP_ID);
            autoCustomStepCheckBox.Initialize();
            autoCustomStepCheckBox.Populate();
            autoCustomStepCheckBox.ValueChanged += AutoCustomStepCheckBox_ValueChanged;

            vaDataTypeDropDownController = new DropDownViewController(Window.Browser, VA_DATATYPE_ID);
            vaDataTypeDropDownController.Initialize();
            vaDataTypeDropDownController.Items = GetDataSourceItems();
            vaDataTypeDropDownController.ValueChanged += VaDataTypeDropDownController_ValueChanged1;
            vaDataTypeDropDownController.Populate();
        }

        /// <summary>
        /// The populate event handler implementation.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // Without parameters of the expected type no chart is bound, so the method returns and
            // the controls keep whatever they showed before.
            var pr = args?.GetParam("PARAMETER") as TPOChartQuickSettingsScreenParameters;

            if (pr != null)
            {
                chart = pr.Chart;
                // Setting Type through the property also shows the matching group and hides the
                // other two.
                Type = pr.Type;
                showSettingsScreen = pr.SettingsDelegate;
                tpoChartSettings = chart.TPOChartSettings;
            }
            else
                return;

            // Styles and history ranges come from the chart model, so they can only be built after
            // the chart is known. Initialize runs before any chart is set, so these lists are
            // filled here.
            styleDropDownController.Items = GetStyles();
            historyRangeDropDownController.Items = GetHistoryRanges();

            buildFromKoefNumericController.Value = (decimal)tpoChartSettings.BuildFromKoeficient;
            profileKoefNumericController.Value = (decimal)tpoChartSettings.ProfileKoeficient;
            customStepNumericController.Value = tpoChartSettings.CustomStep;
            customStepNumericController.Enabled = tpoChartSettings.UseCustomStep;

            // Each lookup falls back to the first item when the chart's current value is not in
            // the list. First() throws if the list is empty.
            var currentBasePeriod = GetBasePeriods().FirstOrDefault(c => c.Value.Equals(tpoChartSettings.BuildFromPeriod));
            if (currentBasePeriod != null)
                buildFromBasePeriodDropDownController.SelectedItem = currentBasePeriod;
            else
                buildFromBasePeriodDropDownController.SelectedItem = GetBasePeriods().First();

            var profilePeriod = GetBasePeriods().FirstOrDefault(c => c.Value.Equals(tpoChartSettings.ProfilePeriod));
            if (profilePeriod != null)
                profileBasePeriodDropDownController.SelectedItem = profilePeriod;
            else
                profileBasePeriodDropDownController.SelectedItem = GetBasePeriods().First();


            // Unlike the other lookups, this one searches the controller's Items, which were just
            // set from the chart's allowed ranges above.
            var currentRange = historyRangeDropDownController.Items.FirstOrDefault(c => c.Value.Equals(tpoChartSettings.HistoryRange));
            if (currentRange != null)
                historyRangeDropDownController.SelectedItem = currentRange;
            else
                historyRangeDropDownController.SelectedItem = historyRangeDropDownController.Items.First();

            var currentStyle = GetStyles().FirstOrDefault(c => c.Value.Equals(tpoChartSettings.Style));
            if (currentStyle != null)
                styleDropDownController.SelectedItem = currentStyle;
            else
                styleDropDownController.SelectedItem = GetStyles().First();

            var currentDisplayStyle = GetDisplayStyles().FirstOrDefault(c => c.Value.Equals(tpoChartSettings.DisplayStyle));
            if (currentDisplayStyle != null)
                displayStyleDropDownController.SelectedItem = currentDisplayStyle;
            else
                displayStyleDropDownController.SelectedItem = GetDisplayStyles().First();

            var currentColoringMode = GetColoringModes().FirstOrDefault(c => c.Value.Equals(tpoChartSettings.ColoringMode));
            if (currentColoringMode != null)
                coloringModeDropDownController.SelectedItem = currentColoringMode;
            else
                coloringModeDropDownController.SelectedItem = GetColoringModes().First();

            var currentPOCType = GetPOCTypes().FirstOrDefault(c => c.Value.Equals(tpoChartSettings.POCType));
            if (currentPOCType != null)
                poctypeDropDownController.SelectedItem = currentPOCType;
            else
                poctypeDropDownController.SelectedItem = GetPOCTypes().First();

            initialBalanceCheckBox.Checked = tpoChartSettings.ShowInitialBalance;
            fixedRatioCheckBox.Checked = tpoChartSettings.FixedRatio;
            midpointCheckBox.Checked = tpoChartSettings.ShowMidPoint;
            valueAreaCheckBox.Checked = tpoChartSettings.ShowValueArea;
            vaValueAreaCheckBox.Checked = tpoChartSettings.VolumeProfileContentSettings.ShowValueArea;
            vaPocCheckBox.Checked = tpoChartSettings.VolumeProfileContentSettings.HighlightPOCValue;
            vaShowBox.Checked = tpoChartSettings.VolumeProfileContentSettings.Enabled;
            autoCustomStepCheckBox.Checked = tpoChartSettings.UseCustomStep;

            // Data source names depend on the symbol's volume type, which is only known once the
            // chart is set, so the list is rebuilt here.
            vaDataTypeDropDownController.Items = GetDataSourceItems();
            var currentDataSource= GetDataSourceItems().FirstOrDefault(c => c.Value.Equals( tpoChartSettings.VolumeProfileContentSettings.Field));
            if (currentDataSource != null)
                vaDataTypeDropDownController.SelectedItem = currentDataSource;
            else
                vaDataTypeDropDownController.SelectedItem = GetDataSourceItems().First();

            // Loading values into the controls may raise ValueChanged and mark settings as
            // pending. Resetting the flag and the warning here makes the screen open clean.
            HaveSettingsToApply = false;
            ShowWarning(null);
        }

        /// <summary>
        /// localization implementation.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            settingsAggregationButtonController.Text = "All settings".Localize();
            settingsStyleButtonController.Text = "All settings".Localize();
            settingsVolumeAnalysisButtonController.Text = "All settings".Localize();
            applyAggregationSettingsButtonController.Text = "Apply".Localize();
            buildFromKoefNumericController.Label = "Build from".Localize();
            profileKoefNumericController.Label = "Profile aggregation".Localize();
            customStepNumericController.Label = "Custom step (ticks)".Localize();
            initialBalanceCheckBox.Label = "Initial balance".Localize();
            midpointCheckBox.Label = "Midpoint".Localize();
            valueAreaCheckBox.Label = "Show value area".Localize();
            vaValueAreaCheckBox.Label = "Show value area".Localize();
            vaPocCheckBox.Label = "Show POC".Localize();
        }

        /// <summary>
        /// drop down list display style value changed event handler
        /// </summary>
        private void DisplayStyleDropDownController_ValueChanged(ViewController viewController)
        {
            // Style controls write straight to the chart settings with no Apply step. Each one
            // writes only when the value actually differs, so loading values in Populate does not
            // reassign them.
            if (tpoChartSettings != null)
            {
                if (!tpoChartSettings.DisplayStyle.Equals(displayStyleDropDownController.SelectedItem.Value))
                {
                    tpoChartSettings.DisplayStyle = (TPOChartDisplayStyle)displayStyleDropDownController.SelectedItem.Value;
                }
            }
        }

        /// <summary>
        /// drop down list coloring mode value changed event handler
        /// </summary>
        private void ColoringModeDropDownController_ValueChanged(ViewController viewController)
        {
            if (tpoChartSettings != null)
            {
                if (!tpoChartSettings.ColoringMode.Equals(coloringModeDropDownController.SelectedItem.Value))
                {
                    tpoChartSettings.ColoringMode = (TPOChartColoringMode)coloringModeDropDownController.SelectedItem.Value;
                }
            }
        }

        /// <summary>
        /// drop down list POCType value changed event handler
        /// </summary>
        private void POCTypeDropDownController_ValueChanged(ViewController viewController)
        {
            if (tpoChartSettings != null)
            {
                if (!tpoChartSettings.POCType.Equals(poctypeDropDownController.SelectedItem.Value))
                {
                    tpoChartSettings.POCType = (TPOChartPOCType)poctypeDropDownController.SelectedItem.Value;
                }
            }
        }

        /// <summary>
        /// The drop down list chart drawing style value changed event handler.
        /// </summary>
        private void StyleDropDownController_ValueChanged(ViewController viewController)
        {
            if (tpoChartSettings != null)
            {
                if (!tpoChartSettings.Style.Equals(styleDropDownController.SelectedItem.Value))
                {
                    tpoChartSettings.Style = (ChartDrawingType)styleDropDownController.SelectedItem.Value;
                }
            }
        }

        /// <summary>
        /// The open setttings screen button click.
        /// </summary>
        private void SettingsButtonController_Click(object sender, EventArgs e)
        {
            // All three "All settings" buttons open the same full settings screen with null
            // arguments. Nothing happens if no delegate was passed in.
            showSettingsScreen?.Invoke(null, null);
        }

        /// <summary>
        /// initial balance check box value changed event handler
        /// </summary>
        /// <param name="viewController">ViewController</param>
        private void InitialBalanceCheckbox_ValueChanged(ViewController viewController)
        {
            if (tpoChartSettings != null && tpoChartSettings.ShowInitialBalance != this.initialBalanceCheckBox.Checked)
            {
                tpoChartSettings.ShowInitialBalance = this.initialBalanceCheckBox.Checked;
            }
        }

        /// <summary>
        /// fixed ratio check box value changed event handler
        /// </summary>
        /// <param name="viewController">ViewController</param>
        private void FixedRatioCheckbox_ValueChanged(ViewController viewController)
        {
            if (tpoChartSettings != null && tpoChartSettings.FixedRatio != this.fixedRatioCheckBox.Checked)
            {
                tpoChartSettings.FixedRatio = this.fixedRatioCheckBox.Checked;
            }
        }

        /// <summary>
        /// midpoint check box value changed event handler
        /// </summary>
        /// <param name="viewController">ViewController</param>
        private void MidpointCheckBox_ValueChanged(ViewController viewController)
        {
            if (tpoChartSettings != null && tpoChartSettings.ShowMidPoint != this.midpointCheckBox.Checked)
            {
                tpoChartSettings.ShowMidPoint = this.midpointCheckBox.Checked;
            }
        }

        /// <summary>
        /// value area check box value changed event handler
        /// </summary>
        /// <param name="viewController">ViewController</param>
        private void ValueAreaCheckBox_ValueChanged(ViewController viewController)
        {
            if (tpoChartSettings != null && tpoChartSettings.ShowValueArea != this.valueAreaCheckBox.Checked)
            {
                tpoChartSettings.ShowValueArea = this.valueAreaCheckBox.Checked;
            }
        }

        /// <summary>
        /// drop down list volume profile data type value changed event handler
        /// </summary>
        private void VaDataTypeDropDownController_ValueChanged1(ViewController viewController)
        {
            if (tpoChartSettings != null)
            {
                if (!tpoChartSettings.VolumeProfileContentSettings.Field.Equals(vaDataTypeDropDownController.SelectedItem.Value))
                {
                    tpoChartSettings.VolumeProfileContentSettings.Field = (VolumeAnalysisField)vaDataTypeDropDownController.SelectedItem.Value;
                }
            }
        }

        /// <summary>
        /// aggregation settings apply button click event handler
        /// </summary>
        private void ApplyAggregationSettingsButtonController_Click(object sender, EventArgs e)
        {
            // Clearing the flag first hides the apply panel and brings back the "All settings"
            // button before the values are written.
            HaveSettingsToApply = false;

            tpoChartSettings.BuildFromKoeficient = (int)buildFromKoefNumericController.Value;
            tpoChartSettings.BuildFromPeriod = (BasePeriod)buildFromBasePeriodDropDownController.SelectedItem.Value;
            tpoChartSettings.ProfileKoeficient = (int) profileKoefNumericController.Value;
            tpoChartSettings.ProfilePeriod = (BasePeriod)profileBasePeriodDropDownController.SelectedItem.Value;
            // The "as" cast leaves HistoryRange null if the selected item's value is not a
            // DateTimeRange.
            tpoChartSettings.HistoryRange = historyRangeDropDownController.SelectedItem.Value as DateTimeRange;

            tpoChartSettings.CustomStep = (int)customStepNumericController.Value;
            tpoChartSettings.UseCustomStep = autoCustomStepCheckBox.Checked;

            // Aggregation values are written one by one above, and a single change notification is
            // raised here after all of them are set, rather than one per property.
            tpoChartSettings.CallOnSettingChanged(TPOChartSettingsChangesType.RequireReload); // Aggregation in the file; the TPO chart re-applies aggregation and range on RequireReload
        }

        /// <summary>
        /// parameter value change would make it active
        /// </summary>
        /// <param name="viewController">calling contoller</param>
        private void AggregationParameter_ValueChanged(ViewController viewController)
        {
            // Any change to an aggregation control only marks settings as pending. Nothing reaches
            // the chart until Apply is clicked.
            HaveSettingsToApply = true;
            string message = null;

            // This returns before ShowWarning, so an earlier warning and the Apply button state
            // stay as they were while either period is unselected.
            if (profileBasePeriodDropDownController.SelectedItem == null ||
                buildFromBasePeriodDropDownController.SelectedItem == null)
            {
                return;
            }

            // Both sides are converted to ticks so periods of different units can be compared.
            // Example: a 2-hour profile against a 30-minute build-from compares 2 hours of ticks
            // with 30 minutes of ticks; the profile is longer, so this check passes.
            if (profileKoefNumericController.Value *
                Period.TicksInBasePeriod((BasePeriod)profileBasePeriodDropDownController.SelectedItem.Value) <
                buildFromKoefNumericController.Value *
                Period.TicksInBasePeriod((BasePeriod)buildFromBasePeriodDropDownController.SelectedItem.Value))
            {
                message =
                    "Incorrect parameters: build from should be less than the profile.".Localize();
            }

            // Only runs when the ordering check passed, so a single message is shown. The profile
            // length must divide evenly by the build-from length. Example: 30 minutes over 10
            // minutes leaves 0 and passes; 25 minutes over 10 minutes leaves 5 and is rejected.
            if (message==null && (profileKoefNumericController.Value *
                Period.TicksInBasePeriod((BasePeriod)profileBasePeriodDropDownController.SelectedItem.Value)) %
                (buildFromKoefNumericController.Value *
                Period.TicksInBasePeriod((BasePeriod)buildFromBasePeriodDropDownController.SelectedItem.Value)) != 0)
            {
                message =
                    "Incorrect parameters: build from should be a multiple of the profile.".Localize();
            }

            // A null message hides the warning panel and enables Apply. Any message disables
            // Apply, so invalid periods cannot be committed.
            ShowWarning(message);
        }

        /// <summary>
        /// volume profile poc check box value changed event handler
        /// </summary>
        private void VaPocCheckBox_ValueChanged(ViewController viewController)
        {
        }

        /// <summary>
        /// volume profile value area check box value changed event handler
        /// </summary>
        private void VaValueAreaCheckBox_ValueChanged(ViewController viewController)
        {
            if (tpoChartSettings != null && tpoChartSettings.VolumeProfileContentSettings.ShowValueArea != this.vaValueAreaCheckBox.Checked)
            {
                tpoChartSettings.VolumeProfileContentSettings.ShowValueArea = this.vaValueAreaCheckBox.Checked;
                if (vaValueAreaCheckBox.Checked)
                {
                    // Turning the volume profile value area on also switches its view to a styled
                    // background. Turning it off leaves the view as it was.
                    tpoChartSettings.VolumeProfileContentSettings.ValueAreaView = VolumeProfileValueAreaView.StyledBackground;
                }
            }
        }

        /// <summary>
        /// volume profile show check box value changed event handler
        /// </summary>
        private void VaShowBox_ValueChanged(ViewController viewController)
        {
            if (tpoChartSettings != null && tpoChartSettings.VolumeProfileContentSettings.Enabled != this.vaShowBox.Checked)
            {
                tpoChartSettings.VolumeProfileContentSettings.Enabled = this.vaShowBox.Checked;
            }
        }

        /// <summary>
        /// The auto custom step check box value changed event handler.
        /// </summary>
        private void AutoCustomStepCheckBox_ValueChanged(ViewController viewController)
        {
            // The checkbox enables the custom step input. It also counts as an aggregation change,
            // so it marks settings as pending and runs the period check again.
            customStepNumericController.Enabled = autoCustomStepCheckBox.Checked;

            AggregationParameter_ValueChanged(viewController);
        }

        /// <summary>
        /// default display style drop down list elements getter
        /// </summary>
        /// <returns>List of ComboItem</returns>
        private List<ComboItem> GetDisplayStyles()
        {
            return new List<ComboItem>()
            {
                new ComboItem("Boxes".Localize(), TPOChartDisplayStyle.Boxes),
                new ComboItem("Letters".Localize(), TPOChartDisplayStyle.Letters)
            };
        }

        /// <summary>
        /// default volume profile data source drop down list elements getter
        /// </summary>
        /// <returns>List of ComboItem</returns>
        private List<ComboItem> GetDataSourceItems()
        {
            // If there is no chart or no symbol, names are built for SymbolVolumeType.None.
            SymbolVolumeType symbolVolumeType = SymbolVolumeType.None;
            if (chart != null && chart.Model.Symbol != null)
            {
                symbolVolumeType = chart.Model.Symbol.VolumeType;
            }

            List<ComboItem> result = new List<ComboItem>();
            // The fields offered come from the volume profile utilities, with these flag
            // arguments.
            VolumeAnalysisField[] availableFields = VolumeProfileUtils.VolumeAnalysisResultItemFieldTypes(true, false, true, false);
            for (int i = 0; i < availableFields.Length; i++)
            {
                result.Add(new ComboItem(VolumeProfileUtils.GetLocalized(availableFields[i], symbolVolumeType), availableFields[i]));
            }
            return result;
        }

        /// <summary>
        /// default volume profile position drop down list elements getter
        /// </summary>
        /// <returns>List of ComboItem</returns>
        private List<ComboItem> GetVAPositions()
        {
            return new List<ComboItem>()
            {
                new ComboItem("Split".Localize(), TPOChartVAProfilePosition.Split),
                new ComboItem("Overlapped".Localize(), TPOChartVAProfilePosition.Overlapped)
            };
        }

        /// <summary>
        /// default coloring mode drop down list elements getter
        /// </summary>
        /// <returns>List of ComboItem</returns>
        private List<ComboItem> GetColoringModes()
        {
            return new List<ComboItem>()
            {
                new ComboItem("Single Color".Localize(), TPOChartColoringMode.SingleColor),
                new ComboItem("Up/Down Profile".Localize(), TPOChartColoringMode.UpDownProfile),
                new ComboItem("Up/Down Bars".Localize(), TPOChartColoringMode.UpDownBars),
                new ComboItem("Heatmap".Localize(), TPOChartColoringMode.HeatMap),
                new ComboItem("Delta Profile".Localize(), TPOChartColoringMode.DeltaProfile),
                new ComboItem("Delta Price".Localize(), TPOChartColoringMode.DeltaPrice),
                new ComboItem("Delta Bars".Localize(), TPOChartColoringMode.DeltaBars),
                new ComboItem("Volume Profile".Localize(), TPOChartColoringMode.VolumeProfile),
                new ComboItem("Volume Price".Localize(), TPOChartColoringMode.VolumePrice),
                new ComboItem("Volume Bars".Localize(), TPOChartColoringMode.VolumeBars),
            };
        }

        /// <summary>
        /// default POC drop down list elements getter
        /// </summary>
        /// <returns>List of ComboItem</returns>
        private List<ComboItem> GetPOCTypes()
        {
            return new List<ComboItem>()
            {
                new ComboItem("None".Localize(), TPOChartPOCType.None),
                new ComboItem("Final".Localize(), TPOChartPOCType.Final),
                new ComboItem("Migrating".Localize(), TPOChartPOCType.Migrating),
                new ComboItem("Final & Migrating".Localize(), TPOChartPOCType.FinalMigrating),
            };
        }

        /// <summary>
        /// default base periods drop down list elements getter
        /// </summary>
        /// <returns>List of ComboItem</returns>
        private List<ComboItem> GetBasePeriods()
        {
            return new List<ComboItem>()
            {
                new ComboItem("Second".Localize(), BasePeriod.Second),
                new ComboItem("Minute".Localize(), BasePeriod.Minute),
                new ComboItem("Hour".Localize(), BasePeriod.Hour),
                new ComboItem("Day".Localize(), BasePeriod.Day),
                new ComboItem("Week".Localize(), BasePeriod.Week),
                new ComboItem("Month".Localize(), BasePeriod.Month),
            };
        }

        /// <summary>
        /// default profile styles drop down list elements getter
        /// </summary>
        /// <returns>List of ComboItem</returns>
        private List<ComboItem> GetStyles()
        {
            List<ComboItem> result = new List<ComboItem>();
            // A null style list gives an empty result, and then selecting First() in Populate
            // would throw.
            var Styles = chart.Model.GetAllowedStyles();

            if (Styles != null)
            {
                foreach (var aStyle in Styles)
                {
                    result.Add(new ComboItem(aStyle.GetDescription(), aStyle));
                }
            }

            return result;
        }

        /// <summary>
        /// profile histiy ranges drop down list elements getter
        /// </summary>
        /// <returns>List of ComboItem</returns>
        private List<ComboItem> GetHistoryRanges()
        {
            List<ComboItem> result = new List<ComboItem>();

            // This needs a bound chart, and the range key is used as the display text.
            foreach (var aRange in chart.Model.GetAllowedRanges())
            {
                result.Add(new ComboItem(aRange.Key, aRange.Value));
            }

            return result;
        }

        /// <summary>
        /// show or hide parameters error warning
        /// </summary>
        /// <param name="message">warning message</param>
        private void ShowWarning(string message)
        {
            // A null or empty message clears the label text and hides the panel.
            Window.Browser.UpdateHtml(NOTIFICATION_LABEL_ID, HtmlAction.InnerText, message);
            Window.Browser.UpdateHtml(NOTIFICATION_PANEL_ID, HtmlAction.Show, string.IsNullOrEmpty(message) ? "false" : "true");

            applyAggregationSettingsButtonController.Enabled = string.IsNullOrEmpty(message);
        }
    }
}
