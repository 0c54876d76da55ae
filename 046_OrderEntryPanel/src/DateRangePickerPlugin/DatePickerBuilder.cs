/*
 * Builds the JavaScript that sets up a jQuery daterangepicker on the element with id demo and
 * reports the applied range back to the host. Two format containers are made once from the
 * platform culture: one for dates, one for dates with time. SetDateFormat picks the active
 * container. Build writes the start and end dates with its .NET pattern and gives the picker the
 * paired JS pattern to read them back. A ranges fragment is spliced in as is.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins.Plugins.PluginParameters;
using BusinessLayer = TradingPlatform.BusinessLayer;

namespace DateRangePickerPlugin
{
    /// <summary>
    /// Pairs a .NET format pattern with its JS equivalent, so text written with one can be parsed
    /// with the other.
    /// </summary>
    internal sealed class DateFormatContainer
    {
        public string DotNetFormat { get; set; }
        public string JSFormat { get; set; }
    }

    internal sealed class DatePickerBuilder
    {
        private readonly DateFormatContainer dateFormatDate;
        private readonly DateFormatContainer dateFormatDateTime;

        public DateFormatContainer DateFormat { get; private set; }

        private DateTime startDate;
        private DateTime endDate;

        private string ranges;

        /// <summary>
        /// This always reads the date-time pattern, whichever format is active. An AM/PM designator
        /// ("tt") means a 12-hour clock, so timePicker24Hour becomes false.
        /// </summary>
        private string timeFormat => dateFormatDateTime.DotNetFormat.Contains("tt") ? "false" : "true";

        private string timePicker;

        public DatePickerBuilder()
        {
            // The defaults hold the current UTC time as is; only the setters convert to the
            // selected time zone.
            startDate = DateTime.UtcNow;
            endDate = DateTime.UtcNow;

            dateFormatDate = new DateFormatContainer()
            {
                DotNetFormat = BusinessLayer.Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.ShortDatePattern,
                JSFormat = ConvertDateTimeToJSFormat(BusinessLayer.Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.ShortDatePattern),

            };

            dateFormatDateTime = new DateFormatContainer()
            {
                DotNetFormat = GetDateTimeDotNetFormat(),
                JSFormat = ConvertDateTimeToJSFormat(GetDateTimeDotNetFormat())
            };

            DateFormat = dateFormatDate;

            ranges = string.Empty;
            timePicker = "true";
        }

        /// <summary>
        /// Quote marks are stripped and .NET tokens are mapped to JS ones. The long year and day
        /// tokens are replaced before their short forms, and the results are upper case, so later
        /// steps leave them alone. For example, "M/d/yyyy h:mm tt" becomes "M/D/YYYY h:mm A".
        /// </summary>
        private static string ConvertDateTimeToJSFormat(string datatimeDotNetFormat) =>
            datatimeDotNetFormat.Replace("'", "").Replace("yyyy", "YYYY").Replace("yy", "YY").Replace("dd", "DD").Replace("d", "D").Replace("tt", "A");

        private string GetDateTimeDotNetFormat() =>
            $"{BusinessLayer.Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.ShortDatePattern} {BusinessLayer.Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.ShortTimePattern}";

        public DatePickerBuilder SetStartDate(DateTime date)
        {
            startDate = BusinessLayer.Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(date);
            return this;
        }

        public DatePickerBuilder SetEndDate(DateTime date)
        {
            endDate = BusinessLayer.Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(date);

            return this;
        }

        public DatePickerBuilder SetDateFormat(DatePickerPluginFormat format)
        {
            // Any other enum value leaves the current format and the timePicker flag unchanged.
            switch (format)
            {
                case DatePickerPluginFormat.DATE:
                    DateFormat = dateFormatDate;
                    timePicker = "false";
                    break;
                case DatePickerPluginFormat.DATETIME:
                    DateFormat = dateFormatDateTime;
                    timePicker = "true";
                    break;
            }

            return this;
        }

        /// <summary>
        /// The fragment goes in raw just before 'startDate', so it must be empty or end with a
        /// comma, as RangesBuilder.Build output does.
        /// </summary>
        public DatePickerBuilder SetRanges(string ranges)
        {
            this.ranges = ranges;
            return this;
        }

        /// <summary>
        /// locale.format tells the picker how to parse the dates written here. On apply, the chosen
        /// dates are formatted with the same JS pattern and sent to the host through bound.onEvent
        /// as a custom event for demo.
        /// </summary>
        public string Build() =>
            $"$('#demo').daterangepicker({{'timePicker': {timePicker},'alwaysShowCalendars': true,'timePicker24Hour': {timeFormat},{ranges}" +
            $"'startDate': '{startDate.ToString(DateFormat.DotNetFormat, BusinessLayer.Core.Instance.TimeUtils.CultureInfo)}'," +
            $"'endDate': '{endDate.ToString(DateFormat.DotNetFormat, BusinessLayer.Core.Instance.TimeUtils.CultureInfo)}'," +
            "'buttonClasses': '','applyButtonClasses': 'default','cancelClass': 'bordered'," +
            $"locale: {{format: '{DateFormat.JSFormat}'}}}}, function(start, end, label){{" +
            $"console.log('New date range selected: ' + start.format('{DateFormat.JSFormat}') + ' to ' + end.format('{DateFormat.JSFormat}') + ' (predefined range: ' + label + ')');" +
            "});$('.daterangepicker').addClass('shadow');" +
            "$('#demo').on('apply.daterangepicker', function (event, picker){bound.onEvent('demo', 'oncustomevent', {" +
            $"StartDate: picker.startDate.format('{DateFormat.JSFormat}'), EndDate: picker.endDate.format('{DateFormat.JSFormat}')," +
            "});});";
    }
}
