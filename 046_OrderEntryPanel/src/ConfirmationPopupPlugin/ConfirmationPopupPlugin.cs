/*
 * Shows a modal, headerless confirmation popup whose text comes from the "TEXT" parameter.
 * Populate stores the parameters, and clicking "confirm_button" runs the "CALLBACK" Action from
 * them before closing the window.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;

namespace ConfirmationPopupPlugin
{
    public class ConfirmationPopupPlugin : Plugin
    {
        private PluginParameters parameters;
        public override System.Drawing.Size DefaultSize => new(446, 46);

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "ConfirmationPopupPlugin",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    ShowInTaskbar = false,
                    CachingBehavior = CachingBehavior.PerApplication,
                    PluginType = PluginType.Modal,
                    WindowBehavior = NativeWindowBehavior.Modal,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
                    WindowDefaultSizeType = NativeWindowDefaultSizeType.Popup,
                    HeaderVisible = false
                },
            };
        }
        private void OnConfirmButtonClick(string elementId, object args)
        {
            // A missing callback or a non-Action value is skipped, and the window still closes.
            var parameters = this.parameters?.GetParam("CALLBACK") as Action;
            if (parameters != null)
            {
                parameters.Invoke();
            }
            this.Window?.Close();
        }

        public override void Initialize()
        {
            base.Initialize();

            this.Window.Browser.AddEventHandler("confirm_button", HtmlElementEvent.OnClick, OnConfirmButtonClick, isFunctional: true, getValue: HtmlGetValueAction.OwnerValue);
        }

        public override void Populate(PluginParameters? args = null)
        {
            // Null args return before base.Populate, so the previously stored parameters and text
            // stay in place.
            if (args is null)
                return;


            PluginParameters parameters = args;
            // The stored parameters are what OnConfirmButtonClick reads, so each Populate with
            // args replaces the callback used by the next confirm.
            this.parameters = parameters;

            base.Populate(args);

            // A "TEXT" value that is not a string is passed as null.
            this.Window.Browser.UpdateHtml("confirmation_text", HtmlAction.SetText, parameters.GetParam("TEXT") as string);
        }
    }
}
