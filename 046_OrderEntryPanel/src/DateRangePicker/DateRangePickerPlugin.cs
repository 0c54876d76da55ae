/*
 * A plugin window that shows a browser-based date range picker and reports the user's choice back
 * to the caller. Initialize listens for a custom event from the page element "demo" and creates
 * the markup builder. Populate takes a DatePickerParams from the arguments, renders the picker
 * from its format, preset ranges and current selection, and clicks the element so the picker
 * opens. When the page raises the event, OnRangeChanged parses both dates, looks for a matching
 * preset, stores the result on the params, invokes their callback and closes the window.
 */
using System;
using System.Drawing;
using System.Dynamic;
using System.Globalization;
using DateRangePickerPlugin;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Plugins.PluginParameters;
namespace DateRangePicker
{
    public sealed class DateRangePickerPlugin : Plugin
    {
        private DatePickerBuilder datePickerBuilder;
        private DatePickerParams datePickerParams;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "DateRangePickerPlugin",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.EnabledWrapPosition,
                    WindowBehavior = NativeWindowBehavior.AlwaysOnTop,
                    ResizeMode = NativeResizeMode.NoResize,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.TopLeft
                }
            };
        }

        public override Size DefaultSize => new Size(808, 508);

        public override void Initialize()
        {
            base.Initialize();

            // The "value" property of the event is what reaches OnRangeChanged as its dynamic
            // argument.
            Window!.Browser.AddEventHandler("demo", "oncustomevent", OnRangeChanged, true, "value");

            datePickerBuilder = new();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // OnRangeChanged reads this field, so Populate must run before the page can raise its
            // event.
            datePickerParams = (DatePickerParams)args!.GetParam("PARAMETER");

            // Arguments are evaluated left to right, so SetDateFormat has already run when its
            // DateFormat is used to format the preset ranges.
            var rendered = datePickerBuilder
                .SetDateFormat(datePickerParams.Format)
                .SetRanges(new RangesBuilder()
                    .AddRanges(datePickerParams.Ranges, datePickerBuilder.DateFormat)
                    .Build())
                .SetStartDate(datePickerParams.RangeSelector.From)
                .SetEndDate(datePickerParams.RangeSelector.To)
                .Build();

            Window!.Browser.UpdateHtml(string.Empty, HtmlAction.InnerHtml, rendered);

            // Clicking the element opens the picker at once instead of waiting for the user.
            Window!.Browser.UpdateHtml(string.Empty, HtmlAction.DoInJavaScript, "$('#demo').click();");
        }

        public override void UpdateSettings()
        {
            base.UpdateSettings();

            datePickerBuilder = new();
        }

        private void OnRangeChanged(string elementId, dynamic args)
        {
            // Payloads that are not an ExpandoObject are ignored, and the window stays open.
            if (args is not ExpandoObject obj)
                return;

            dynamic ago = obj;

            // The text is parsed with the same format the picker was rendered with; ParseExact
            // throws if the page sends any other layout.
            DateTime start = DateTime.ParseExact(
                ago.StartDate.ToString(),
                datePickerBuilder.DateFormat.DotNetFormat,
                Core.Instance.TimeUtils.CultureInfo.DateTimeFormat);
            DateTime end = DateTime.ParseExact(
                ago.EndDate.ToString(),
                datePickerBuilder.DateFormat.DotNetFormat,
                Core.Instance.TimeUtils.CultureInfo.DateTimeFormat);

            // This unconverted range stays the result unless a preset below matches.
            var selected = new DateTimeRange(start, end);

            switch (datePickerParams.Format)
            {
                case DatePickerPluginFormat.PlatformSelectorUsing24HrsTime:
                {
                    // In this mode the bounds are converted to UTC before presets are compared,
                    // with a tolerance under one minute: a preset starting at 09:00:30 matches a
                    // pick of 09:00.
                    start = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(start);
                    end = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(end);

                    foreach (var range in datePickerParams.Ranges.Values)
                    {
                        bool startMatch = Math.Abs((range.From - start).TotalMinutes) < 1;
                        bool endMatch = Math.Abs((range.To - end).TotalMinutes) < 1;

                        if (startMatch && endMatch)
                        {
                            selected = range;
                            break;
                        }
                    }

                    break;
                }
                // Only calendar dates are compared here, so times are ignored and no time-zone
                // conversion is made.
                case DatePickerPluginFormat.Classic:
                {
                    foreach (var range in datePickerParams.Ranges.Values)
                    {
                        if (start.Date == range.From.Date
                            && end.Date == range.To.Date)
                        {
                            selected = range;
                            break;
                        }
                    }

                    break;
                }
            }

            // For a custom pick, the existing selector gets the parsed bounds, which are in UTC in
            // 24-hour mode; a matched preset is copied into a new range.
            if (selected.RangeType == DateTimeRangeType.Custom)
                datePickerParams.RangeSelector.SetRange(start, end);
            else
                datePickerParams.RangeSelector = new DateTimeRange(selected);

            // The callback gets the updated params before the window closes.
            datePickerParams.Callback(datePickerParams);

            Window!.Close();
        }
    }
}
