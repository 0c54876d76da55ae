/*
 * Edits up to three historical comparison dates for the forward curve panel, each as an on/off
 * checkbox paired with a date-only picker. Initialize builds the six controllers, defaults each
 * picker to the current UTC time and subscribes the change handlers. Populate then loads the
 * checkboxes and dates from the ForwardCurvePanelSettings passed under "PARAMETER". There is no
 * apply step: each handler writes its control's value straight into that settings object as soon
 * as it changes, so a caller holding the same object sees edits immediately.
 */
using ForwardCurvePanel.BusinessObjects;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;

namespace ForwardCurvePanel.AdditionalScreens
{
    public sealed class HistoricalCurvesScreen : Plugin
    {
        private CheckBoxViewController historyDate1EnabledController;
        private CheckBoxViewController historyDate2EnabledController;
        private CheckBoxViewController historyDate3EnabledController;
        private DateTimeViewController historyDate1Controller;
        private DateTimeViewController historyDate2Controller;
        private DateTimeViewController historyDate3Controller;
        /// <summary>
        /// The caller's settings object, kept by reference from Populate and changed in place by
        /// every handler. It is null after a Populate without settings.
        /// </summary>
        private ForwardCurvePanelSettings settings;

        /// <summary>
        /// Describes a temporarily cached, resizable child window of the main platform window,
        /// opened at the mouse position and kept out of the taskbar.
        /// </summary>
        public static new PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = "HistoricalCurvesScreen",
                TemplateName = "HistoricalCurvesScreen.html",
                FolderName = "ForwardCurvePanel",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.WindowMouseLocation,
                    CachingBehavior = CachingBehavior.TemporaryCache,
                    ResizeMode = NativeResizeMode.AllDirections,
                    WindowBehavior = NativeWindowBehavior.Normal_ChildWindowOfMainPlatformWindow,
                    ShowInTaskbar = false
                }
            };
        }

        public override Size DefaultSize
        {
            get
            {
                return new Size(220, 130);
            }
        }

        public override void Initialize()
        {
            base.Initialize();

            // Each slot N pairs the template elements HistoryDateNEnabled and HistoryDateN, and
            // the blocks below differ only in N.
            this.historyDate1EnabledController = new CheckBoxViewController(this.Window.Browser, "HistoryDate1Enabled");
            this.historyDate1EnabledController.Initialize();
            this.historyDate1EnabledController.Populate();
            this.historyDate1EnabledController.ValueChanged += this.HistoryDate1EnabledController_ValueChanged;

            this.historyDate2EnabledController = new CheckBoxViewController(this.Window.Browser, "HistoryDate2Enabled");
            this.historyDate2EnabledController.Initialize();
            this.historyDate2EnabledController.Populate();
            this.historyDate2EnabledController.ValueChanged += this.HistoryDate2EnabledController_ValueChanged;

            this.historyDate3EnabledController = new CheckBoxViewController(this.Window.Browser, "HistoryDate3Enabled");
            this.historyDate3EnabledController.Initialize();
            this.historyDate3EnabledController.Populate();
            this.historyDate3EnabledController.ValueChanged += this.HistoryDate3EnabledController_ValueChanged;

            this.historyDate1Controller = new DateTimeViewController(this.Window.Browser, "HistoryDate1");
            this.historyDate1Controller.Initialize();
            // The current UTC time is only a default until Populate replaces it with the stored
            // date. DateOnly limits the picker to the date part.
            this.historyDate1Controller.SelectedDate = Core.Instance.TimeUtils.DateTimeUtcNow;
            this.historyDate1Controller.Format = DatePickerFormat.DateOnly;
            this.historyDate1Controller.Populate();
            // Subscribing after the default is set means that setup step cannot reach the handler,
            // which writes into settings that Populate has not supplied yet.
            this.historyDate1Controller.ValueChanged += this.HistoryDate1Controller_ValueChanged;

            this.historyDate2Controller = new DateTimeViewController(this.Window.Browser, "HistoryDate2");
            this.historyDate2Controller.Initialize();
            this.historyDate2Controller.SelectedDate = Core.Instance.TimeUtils.DateTimeUtcNow;
            this.historyDate2Controller.Format = DatePickerFormat.DateOnly;
            this.historyDate2Controller.Populate();
            this.historyDate2Controller.ValueChanged += this.HistoryDate2Controller_ValueChanged;

            this.historyDate3Controller = new DateTimeViewController(this.Window.Browser, "HistoryDate3");
            this.historyDate3Controller.Initialize();
            this.historyDate3Controller.SelectedDate = Core.Instance.TimeUtils.DateTimeUtcNow;
            this.historyDate3Controller.Format = DatePickerFormat.DateOnly;
            this.historyDate3Controller.Populate();
            this.historyDate3Controller.ValueChanged += this.HistoryDate3Controller_ValueChanged;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Loads all six controls from the passed settings. Without settings, the field is
            // cleared and the controls keep what they showed before.
            ForwardCurvePanelSettings settings = args?.GetParam("PARAMETER") as ForwardCurvePanelSettings;

            if (settings != null)
            {
                this.settings = settings;

                // For example, when HistoryDate2Enabled is false, the second checkbox is cleared
                // but its picker still receives HistoryDate2, so the stored date is kept for a
                // later re-enable.
                this.historyDate1EnabledController.Checked = settings.HistoryDate1Enabled;
                this.historyDate2EnabledController.Checked = settings.HistoryDate2Enabled;
                this.historyDate3EnabledController.Checked = settings.HistoryDate3Enabled;

                this.historyDate1Controller.SelectedDate = settings.HistoryDate1;
                this.historyDate2Controller.SelectedDate = settings.HistoryDate2;
                this.historyDate3Controller.SelectedDate = settings.HistoryDate3;
            }
            else
            {
                this.settings = null;
            }
        }

        /// <summary>
        /// Copies the picked date into the matching settings field. The handlers for slots 2 and 3
        /// do the same with their own fields.
        /// </summary>
        private void HistoryDate1Controller_ValueChanged(ViewController viewController)
        {
            this.settings.HistoryDate1 = this.historyDate1Controller.SelectedDate.Value;
        }

        private void HistoryDate2Controller_ValueChanged(ViewController viewController)
        {
            this.settings.HistoryDate2 = this.historyDate2Controller.SelectedDate.Value;
        }

        private void HistoryDate3Controller_ValueChanged(ViewController viewController)
        {
            this.settings.HistoryDate3 = this.historyDate3Controller.SelectedDate.Value;
        }

        /// <summary>
        /// Records the slot's on/off state and enables or disables its date picker to match, so an
        /// unchecked slot's date cannot be changed until the slot is switched back on. Slots 2 and
        /// 3 follow the same pattern.
        /// </summary>
        private void HistoryDate1EnabledController_ValueChanged(ViewController viewController)
        {
            this.settings.HistoryDate1Enabled = this.historyDate1EnabledController.Checked;
            this.historyDate1Controller.Enabled = this.historyDate1EnabledController.Checked;
        }

        private void HistoryDate2EnabledController_ValueChanged(ViewController viewController)
        {
            this.settings.HistoryDate2Enabled = this.historyDate2EnabledController.Checked;
            this.historyDate2Controller.Enabled = this.historyDate2EnabledController.Checked;
        }

        private void HistoryDate3EnabledController_ValueChanged(ViewController viewController)
        {
            this.settings.HistoryDate3Enabled = this.historyDate3EnabledController.Checked;
            this.historyDate3Controller.Enabled = this.historyDate3EnabledController.Checked;
        }
    }
}
