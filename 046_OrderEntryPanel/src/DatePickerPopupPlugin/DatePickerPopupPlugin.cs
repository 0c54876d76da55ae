/*
 * Shows a date picker popup and returns the date the user picks to the opener. Populate keeps the
 * parameters and runs scripts in the browser that set the initial date and the allowed range. The
 * initial date is the "PARAMETER" value or now, and the range comes from "MinDate" and "MaxDate".
 * It then listens for changes of the selected-date element. OnDateChanged parses that element's
 * value, hands the date to the opener's "UPDATE_ACTION" callback and closes the window, and
 * Dispose removes the listener.
 */
using System;
using System.Drawing;
using System.Globalization;
using TradingPlatform.PresentationLayer.Plugins;

namespace DatePickerPopupPlugin
{
    public sealed class DatePickerPopupPlugin : Plugin
    {
        private const string DATEPICKER_CONTROL_ID = "datepicker";
        private const string SELECTEDVALUE_CONTROL_ID = "selectedDate";
        /// <summary>
        /// Kept from Populate so that OnDateChanged can reach the opener's callback.
        /// </summary>
        private PluginParameters currentParameters;

        public override Size DefaultSize => new(200, 250);

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "DatePickerPopupPlugin",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.CachedLazyLoad,
                    PluginType = PluginType.Transparent,
                    WindowBehavior = NativeWindowBehavior.ManagedPlugin,
                    AllowsTransparency = true,
                    ResizeMode = NativeResizeMode.Empty,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.AppCenter
                }
            };
        }

        public override void Populate(PluginParameters args = null)
        {
            if (args is not null)
            {
                currentParameters = args;
                var initialDate = DateTime.Now;
                // A missing parameter, or one that is not a DateTime, leaves the current date as
                // the initial selection.
                if (args.GetParam("PARAMETER") is DateTime p)
                {
                    initialDate = p;
                }
                // The date is written in the round-trip "O" format so that the JavaScript Date
                // constructor gets an ISO string that does not depend on the culture.
                var js = $"$('#{DATEPICKER_CONTROL_ID}').datepicker('setDate', new Date('{initialDate:O}'))";
                Window.Browser.UpdateHtml("", HtmlAction.Execute, js);

                //if parameters interval is valid date time set it here
                DateTime minDate = DateTime.MinValue;
                // A missing MinDate, or one equal to default(DateTime), falls back to
                // DateTime.MinValue; MaxDate below falls back to DateTime.MaxValue in the same
                // way.
                if (currentParameters.GetParam("MinDate") is DateTime min)
                {
                    if (min != default)
                    {
                        minDate = min;
                    }
                }
                Window.Browser.UpdateHtml("", HtmlAction.Execute, $"$('#{DATEPICKER_CONTROL_ID}').datepicker('option', 'minDate', new Date('{minDate:O}'))");
                DateTime maxDate = DateTime.MaxValue;
                if (currentParameters.GetParam("MaxDate") is DateTime max)
                {
                    if (max != default)
                    {
                        maxDate = max;
                    }
                }
                Window.Browser.UpdateHtml("", HtmlAction.Execute, $"$('#{DATEPICKER_CONTROL_ID}').datepicker('option', 'maxDate', new Date('{maxDate:O}'))");

                base.Populate(args);
                // The handler is registered on every Populate, with the element's "value" passed
                // to OnDateChanged as args.
                Window.Browser.AddEventHandler(SELECTEDVALUE_CONTROL_ID, "onchange", OnDateChanged, true, "value");
            }
        }

        private void OnDateChanged(string elementId, object args)
        {
            // "M/d/yyyy"
            if (!DateTime.TryParseExact(args as string, "M/d/yyyy",
                CultureInfo.InvariantCulture, DateTimeStyles.None, out var newDateTime))
            {
                return;
            }

            // Only an Action<DateTime> is invoked; a callback of any other type is skipped, but
            // the window still closes.
            if (currentParameters?.GetParam("UPDATE_ACTION") is Action<DateTime> updateAction)
            {
                updateAction?.Invoke(newDateTime);
            }

            Window.Close();
        }

        public override void Dispose()
        {
            // Removes the onchange handler registered in Populate before the base disposal.
            Window.Browser.RemoveEventHandler(SELECTEDVALUE_CONTROL_ID, "onchange", OnDateChanged);
            base.Dispose();
        }
    }
}
