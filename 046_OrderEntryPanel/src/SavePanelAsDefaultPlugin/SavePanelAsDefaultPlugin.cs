/*
 * Shows a small popup with Save and Cancel buttons and three checkboxes, and reports the user's
 * choices through a callback supplied by the caller. Initialize binds view controllers to the page
 * elements and wires their events. Populate then reads the title, the callback and an
 * advanced-settings flag from the plugin parameters, and resets the checkboxes. Each checkbox
 * handler copies its checked state into a matching bool field. Save, by click or Enter, closes the
 * window and passes those three fields to the callback, while Cancel only closes the window.
 */
using System;
using System.Drawing;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SavePanelAsDefaultPlugin
{
    public class SavePanelAsDefaultPlugin : Plugin
    {

        public static PluginInfo GetInfo() =>
    new PluginInfo
    {
        Name = "SavePanelAsDefaultPlugin",
        Title = "Save as default",
        WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
        {
            AllowsTransparency = true,
            CachingBehavior = CachingBehavior.UnloadWhenInactive,
            PluginType = PluginType.Inner,
            ResizeMode = NativeResizeMode.NoResize,
            WindowBehavior = NativeWindowBehavior.Popup,
            HeaderVisible = true,
            WindowDefaultPositionType = NativeWindowDefaultPositionType.TopLeftCorner
        }
    };

        /// <summary>
        /// Fixed size, matching the NoResize popup declared in GetInfo.
        /// </summary>
        public override Size DefaultSize { get => new Size(255, 400); }

        /// <summary>
        /// Each controller is bound to the page element with the given id. This must run before
        /// Populate, which uses the checkbox controllers without null checks.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            saveController = new ButtonViewController(Window.Browser, "save");
            saveController.Initialize();
            saveController.Click += SaveController_Click;
            cancelController = new ButtonViewController(Window.Browser, "cancel");
            cancelController.Initialize();
            cancelController.Click += CancelController_Click;

            saveSizeController = new CheckBoxViewController(Window.Browser, "saveSize");
            saveSizeController.Initialize();
            saveSizeController.Populate();
            saveSizeController.ValueChanged += SaveSizeController_ValueChanged;

            // Only the account and symbol boxes get a VisibilityElementId, which Populate uses
            // through Visible to show them only in advanced mode.
            saveAccountController = new CheckBoxViewController(Window.Browser, "saveAccount") { VisibilityElementId = "saveAccount" };
            saveAccountController.Initialize();
            saveAccountController.Populate();
            saveAccountController.ValueChanged += SaveAccountController_ValueChanged;

            saveSymbolController = new CheckBoxViewController(Window.Browser, "saveSymbol") { VisibilityElementId = "saveSymbol" };
            saveSymbolController.Initialize();
            saveSymbolController.Populate();
            saveSymbolController.ValueChanged += SaveSymbolController_ValueChanged;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // With null args every GetParam is skipped, so the title and callback become null. The
            // (bool?) cast of null falls back to false, so the advanced options stay hidden.
            CustomTitle = (string)args?.GetParam("TITLE");
            callback = (Action<bool, bool, bool>)args?.GetParam("CALLBACK");
            withAdvancedSettings = ((bool?)args?.GetParam("PARAMETER")) ?? false;
            saveSizeController.Checked = false;
            saveAccountController.Checked = false;
            saveSymbolController.Checked = false;
            saveAccountController.Visible = withAdvancedSettings;
            saveSymbolController.Visible = withAdvancedSettings;
        }

        #region EventHandlers

        public override void Dispose()
        {
            saveController?.Dispose();
            cancelController?.Dispose();
            saveSizeController?.Dispose();
            saveAccountController?.Dispose();
            saveSymbolController?.Dispose();
            base.Dispose();
        }
        private void CancelController_Click(object sender, EventArgs e)
        {
            Window.Close();
        }

        /// <summary>
        /// The window is closed before the callback runs. With no CALLBACK parameter the choices
        /// are discarded.
        /// </summary>
        private void SaveController_Click(object sender, EventArgs e)
        {
            Window.Close();
            callback?.Invoke(saveSize, saveAccount, saveSymbol);
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // Enter acts like a Save click only while the save button is enabled, and then marks
            // the key handled. Base handling still runs either way.
            if (ev.Key == NativeKey.Enter && saveController != null && saveController.Enabled)
            {
                SaveController_Click(this, EventArgs.Empty);
                ev.Handled = true;
            }
            base.OnKeyDown(ev);
        }

        private void SaveSizeController_ValueChanged(ViewController viewController)
        {
            saveSize = saveSizeController.Checked;
        }

        private void SaveAccountController_ValueChanged(ViewController viewController)
        {
            saveAccount = saveAccountController.Checked;
        }

        private void SaveSymbolController_ValueChanged(ViewController viewController)
        {
            saveSymbol = saveSymbolController.Checked;
        }
        #endregion

        #region Members
        ButtonViewController saveController;
        ButtonViewController cancelController;
        CheckBoxViewController saveSizeController;
        CheckBoxViewController saveAccountController;
        CheckBoxViewController saveSymbolController;
        /// <summary>
        /// These mirror the checkbox states. They are updated only in the ValueChanged handlers and
        /// read when Save is pressed.
        /// </summary>
        bool saveSize = false;
        bool saveAccount = false;
        bool saveSymbol = false;
        private Action<bool, bool, bool> callback;
        bool withAdvancedSettings = false;
        #endregion

    }
}
