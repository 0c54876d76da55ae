/*
 * Runs a small tool-window plugin whose three checkboxes toggle which analytics views an
 * OptionAnalyticsModeSelector reports as visible. Initialize binds the checkboxes, and Populate
 * takes the selector from the "PARAMETER" argument and copies its flags into them. Each later
 * checkbox change writes its single flag back to the selector. The suppressEvents flag keeps
 * Populate's own assignments from being echoed back as user changes.
 */
using OptionAnalyticsPanel.Renderers;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OptionAnalyticsPanel.AdditionalScreens.OptionAnalyticsPopupScreen
{
    public class SelectModePopupScreen : Plugin
    {
        #region DATA

        private const string OPTION_DESK_ID = "optionDesk";
        private const string ANALYZER_ID = "analyzer";
        private const string VOLATILITY_SMILE_ID = "volatilitySmile";

        /// <summary>
        /// Kept across Populate calls; it is replaced only when a new selector is passed in.
        /// </summary>
        private OptionAnalyticsModeSelector modeSelector;
        /// <summary>
        /// True only while Populate pushes the selector's values into the checkboxes.
        /// </summary>
        private bool suppressEvents;

        private CheckBoxViewController optionDeskController;
        private CheckBoxViewController analyzerController;
        private CheckBoxViewController volatilitySmile;

        #endregion DATA

        #region CONSTRUCTORS

        public static PluginInfo GetInfo()
        {
            // The window opens centered on the current screen, is cached so only one instance
            // opens, cannot be resized and stays out of the taskbar. Its layout comes from the
            // named HTML template in the plugin folder.
            return new PluginInfo()
            {
                Name = "OptionAnalyticsSelectModePopupScreen",
                TemplateName = "OptionAnalyticsModeSelector.html",
                FolderName = "OptionAnalyticsPanel",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterCurrentScreen,
                    CachingBehavior = CachingBehavior.OpenOnce,
                    ResizeMode = NativeResizeMode.NoResize,
                    WindowBehavior = NativeWindowBehavior.ToolWindow,
                    ShowInTaskbar = false,
                },
            };
        }

        #endregion CONSTRUCTORS

        #region OVERRIDES PROPERTIES

        public override Size DefaultSize { get { return new Size(210, 360); } }

        #endregion OVERRIDES PROPERTIES

        #region OVERRIDES PUBLIC AREA

        public override void Initialize()
        {
            base.Initialize();

            // Each controller binds to an element id that must exist in the HTML template.
            // Handlers are attached before Populate here, which is why suppressEvents is needed
            // later.
            optionDeskController = new CheckBoxViewController(this.Window.Browser, OPTION_DESK_ID);
            optionDeskController.Initialize();
            optionDeskController.ValueChanged += OptionDesk_ValueChanged;
            optionDeskController.Populate();

            analyzerController = new CheckBoxViewController(this.Window.Browser, ANALYZER_ID);
            analyzerController.Initialize();
            analyzerController.ValueChanged += AnalyzerController_ValueChanged;
            analyzerController.Populate();

            volatilitySmile = new CheckBoxViewController(this.Window.Browser, VOLATILITY_SMILE_ID);
            volatilitySmile.Initialize();
            volatilitySmile.ValueChanged += VolatilitySmile_ValueChanged;
            volatilitySmile.Populate();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // A missing argument, or one that is not an OptionAnalyticsModeSelector, leaves the
            // previous selector in place.
            if (args?.GetParam("PARAMETER") is OptionAnalyticsModeSelector renderer)
                modeSelector = renderer;

            if (this.modeSelector != null)
            {
                // Without this guard, each assignment below could raise ValueChanged and write the
                // same value straight back to the selector.
                this.suppressEvents = true;
                optionDeskController.Checked = this.modeSelector.IsOptionsDeskVisible;
                analyzerController.Checked = this.modeSelector.IsAnalyzerVisible;
                volatilitySmile.Checked = this.modeSelector.IsVolatitilySmileVisible;
                this.suppressEvents = false;
            }
        }

        public override void Dispose()
        {
            // Each controller is null-checked because Dispose can run without a prior Initialize.
            base.Dispose();

            if (optionDeskController != null)
            {
                optionDeskController.ValueChanged -= OptionDesk_ValueChanged;
                optionDeskController.Dispose();
            }

            if (analyzerController != null)
            {
                analyzerController.ValueChanged -= AnalyzerController_ValueChanged;
                analyzerController.Dispose();
            }

            if (volatilitySmile != null)
            {
                volatilitySmile.ValueChanged -= VolatilitySmile_ValueChanged;
                volatilitySmile.Dispose();
            }
        }

        #endregion OVERRIDES PUBLIC AREA

        private void OptionDesk_ValueChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController viewController)
        {
            if (suppressEvents)
                return;

            // Each handler updates only its own flag, leaving the other two untouched.
            modeSelector.IsOptionsDeskVisible = optionDeskController.Checked;
        }

        private void AnalyzerController_ValueChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController viewController)
        {
            if (suppressEvents)
                return;

            modeSelector.IsAnalyzerVisible = analyzerController.Checked;
        }

        private void VolatilitySmile_ValueChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController viewController)
        {
            if (suppressEvents)
                return;

            modeSelector.IsVolatitilySmileVisible = volatilitySmile.Checked;
        }
    }
}
