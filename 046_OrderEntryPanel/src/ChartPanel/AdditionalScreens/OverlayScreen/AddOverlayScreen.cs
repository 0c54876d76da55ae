/*
 * Shows an overlay's settings in a dialog window and writes edits straight back to the overlay.
 * Initialize creates the settings container and the Apply and Cancel controllers and wires their
 * events. Populate must come after it, because it uses the container without a null check.
 * Populate takes the overlay, a callback and a flag from the parameters, binds the flattened
 * settings and sets the buttons' visibility. Each edit replaces the overlay's settings and
 * rechecks whether Apply is allowed. Apply runs the callback and closes the window; Cancel only
 * closes it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace ChartPanel.AdditionalScreens.OverlayScreen
{
    public class AddOverlayScreen : Plugin
    {
        private const string ID_SETTINGS_CONTAINER = "settings_container";
        private SettingItemContainerViewController? settingsContainer;
        private ButtonViewController? applyButton;
        private ButtonViewController? cancelButton;
        private ChartOverlay? overlay;
        private Action? addOverlayCallback = default!;

        public static new PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = nameof(AddOverlayScreen),
                Title = loc.key("Overlay settings"),
                TemplateName = "layoutOverlay.html",
                FolderName = "ChartPanel",
                WindowParameters = new(NativeWindowParameters.Screen)
                {
                    WindowBehavior = NativeWindowBehavior.Standard,
                    WindowDefaultSizeType = NativeWindowDefaultSizeType.FixedFromTemplate,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterParent,
                    HeaderVisible = true,
                }
            };
        }

        public override Size DefaultSize => new(342, 483);
        /// <summary>
        /// Sets the CSS class of the buttons container to "false" when true and to "true" when
        /// false. Setting it has no other effect.
        /// </summary>
        private bool ShowButtons { set => Window.Browser.UpdateHtml("buttonsContainer", HtmlAction.Class, value ? "false" : "true"); }

        public override void Initialize()
        {
            base.Initialize();
            this.settingsContainer = new SettingItemContainerViewController(Window.Browser, ID_SETTINGS_CONTAINER);
            this.settingsContainer.ValueChanged += Container_ValueChanged;
            this.applyButton = new ButtonViewController(Window.Browser, "apply");
            this.applyButton.Initialize();
            this.applyButton.Click += OnApplyClick;
            this.cancelButton = new ButtonViewController(Window.Browser, "cancel");
            this.cancelButton.Initialize();
            this.cancelButton.Click += OnCancelClick;
        }

        /// <summary>
        /// The overlay comes from "PARAMETER" and the callback from "CALLBACK". With no args, or an
        /// args object holding no ChartOverlay, it returns before any settings are bound or the
        /// buttons are populated.
        /// </summary>
        public override void Populate(PluginParameters? args = null)
        {
            base.Populate(args);
            if (args == null)
            {
                return;
            }
            this.overlay = args.GetParam("PARAMETER") as ChartOverlay;
            this.addOverlayCallback = args.GetParam("CALLBACK") as Action;
            if (this.overlay == null)
            {
                return;
            }

            // ExpandGroups flattens grouped settings for the container. Container_ValueChanged
            // reverses this with RestoreGroupsNesting before it writes back.
            this.settingsContainer!.Settings = this.overlay.Settings.ExpandGroups().ToList();
            this.applyButton?.Populate();
            this.cancelButton?.Populate();
            // "IsSettings" is read with a direct cast, so it must be present and hold a bool.
            ShowButtons = (bool)args.GetParam("IsSettings");
            this.Window.Browser.UpdateHtml(ID_SETTINGS_CONTAINER, HtmlAction.Show, "none");
            UpdateApplyButtonEnability();
        }

        public override void Localize()
        {
            base.Localize();

            this.applyButton!.Text = loc._("Apply");
            this.applyButton!.Tooltip = loc._("Apply overlay");
            this.cancelButton!.Text = loc._("Cancel");
        }

        /// <summary>
        /// Handlers are detached before each controller is disposed. The container and both buttons
        /// must exist, so this relies on Initialize having run.
        /// </summary>
        public override void Dispose()
        {
            this.settingsContainer!.ValueChanged -= Container_ValueChanged;
            this.settingsContainer?.Dispose();
            this.applyButton!.Click -= OnApplyClick;
            this.applyButton?.Dispose();
            this.cancelButton!.Click -= OnCancelClick;
            this.cancelButton?.Dispose();
            base.Dispose();
        }

        private void Container_ValueChanged(ViewController viewController)
        {
            if (viewController is not SettingItemViewController settingItemViewController)
            {
                return;
            }
            // The overlay's settings become a one-item list built from the item that changed, with
            // its group nesting restored.
            this.overlay!.Settings = new List<SettingItem>() { settingItemViewController.SettingItem.RestoreGroupsNesting() };
            UpdateApplyButtonEnability();
        }

        /// <summary>
        /// The callback, if one was given, runs before the window closes.
        /// </summary>
        private void OnApplyClick(object? sender, EventArgs args)
        {
            addOverlayCallback?.Invoke();
            Window.Close();
        }

        /// <summary>
        /// Closes the window without running the callback.
        /// </summary>
        private void OnCancelClick(object? sender, EventArgs args)
        {
            Window.Close();
        }

        /// <summary>
        /// Apply stays disabled while there is no overlay or the overlay's Symbol is null.
        /// </summary>
        private void UpdateApplyButtonEnability()
        {
            this.applyButton!.Enabled = overlay?.Symbol != null;
        }
    }
}
