/*
 * Dialog that edits one setting and hands its value to a callback when the window hides. Populate
 * shows the setting passed as PARAMETER and sets needApplyValue. Escape clears that flag before
 * closing. Return or a selector change closes with the flag still set, so the hide handler calls
 * the callback with the current value. The window is cached and single instance, so Populate
 * starts by clearing the old settings.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace EditPlugin
{
    public sealed class EditPlugin : Plugin
    {
        private SettingItem setting;
        private Action<object> callback;
        /// <summary>
        /// This turns true once a setting is populated, and only Escape turns it off. Closing by
        /// Return, by a selector change or otherwise therefore applies the value.
        /// </summary>
        private bool needApplyValue = false;
        private SettingItemContainerViewController settingsContainer;

        public static PluginInfo GetInfo() => new PluginInfo()
        {
            Name = "EditPlugin",
            Title = TradingPlatform.BusinessLayer.loc.key("Edit"),
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                CachingBehavior = CachingBehavior.Enabled,
                PluginType = PluginType.Dialog,
                WindowBehavior = NativeWindowBehavior.SingleInstance,
                AllowsTransparency = true,
                ResizeMode = NativeResizeMode.NoResize,
                HeaderVisible = false,
                WindowDefaultSizeType = NativeWindowDefaultSizeType.UseHtmlWindowSize,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.LastCachedPosition,
                ShowInTaskbar = false,
            }
        };

        public override Size DefaultSize => new Size(95, 100);

        public override void Initialize()
        {
            base.Initialize();

            this.Window.VisibleChangedNative += Window_VisibleChangedNative;

            settingsContainer = new SettingItemContainerViewController(Window.Browser, "panel");
            settingsContainer.Initialize();
            settingsContainer.ValueChanged += SettingsContainer_ValueChanged;
        }

        private void SettingsContainer_ValueChanged(ViewController viewController)
        {
            // Choosing an option in a selector finishes the edit. The window closes at once, and
            // the hide handler applies the choice.
            if (setting is SettingItemSelectorLocalized || setting is SettingItemSelector)
            {
                this.Window.Close();
            }
        }

        private void Window_VisibleChangedNative(INativeWindow obj)
        {
            if (!obj.IsVisibleNative)
            {
                // This runs on every visibility change but acts only when hiding. The null check
                // stops a Populate without a setting from firing a stale callback.
                if (needApplyValue && this.setting != null)
                {
                    this.callback?.Invoke(this.setting.Value);
                }
            }
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            if (!ev.Handled)
            {
                if (ev.Key == NativeKey.Escape)
                {
                    needApplyValue = false;
                    ev.Handled = true;
                    this.Window.Close();
                }

                if (ev.Key == NativeKey.Return)
                {
                    ev.Handled = true;
                    this.Window.Close();
                }
            }

            base.OnKeyDown(ev);
        }

        public override void Populate(PluginParameters pluginParams = null)
        {
            base.Populate(pluginParams);

            // Cleared first, so an earlier setting is not shown if this call returns early.
            settingsContainer.Settings = new List<SettingItem>();

            setting = pluginParams?.GetParam("PARAMETER") as SettingItem;

            callback = pluginParams?.GetParam("CALLBACK") as Action<object>;

            // The flag is applied only when passed as a bool. When it is absent, the window always
            // closes on a second click.
            if (pluginParams?.GetParam("CloseWindowBySecondClick") is bool closeWindowBySecondClickParam)
            {
                if (this.Window != null)
                {
                    this.Window.CloseWindowBySecondClick = closeWindowBySecondClickParam;
                }
            }
            else
            {
                this.Window.CloseWindowBySecondClick = true;
            }

            if (setting == null)
            {
                return;
            }

            // Date-time and string settings apply on each input, so setting.Value is current when
            // the window hides.
            if (setting is SettingItemDateTime dateTimeSetting)
            {
                dateTimeSetting.ApplyOnEachInput = true;
            }

            if (setting is SettingItemString stringSetting)
            {
                stringSetting.ApplyOnEachInput = true;
            }

            needApplyValue = true;

            settingsContainer.Settings = new List<SettingItem>() { setting };

            // Only the presence of a bool ApplyOnEachInput matters, not its value. For an int
            // number setting, the callback then also fires on every change, in addition to the
            // final call on hide.
            if (pluginParams?.GetParam("ApplyOnEachInput") is bool applyOnEachInput)
            {
                if (settingsContainer.TryGetViewController(setting.Name, out SettingItemNumberViewController<int> controller))
                {
                    controller.ValueChanged += (_) => this.callback?.Invoke(this.setting.Value);
                }
            }

            settingsContainer.Focus();
        }


        public override void Dispose()
        {
            this.settingsContainer?.Dispose();

            base.Dispose();
        }
    }
}
