/*
 * Collects named preset ranges and renders them as the "ranges: {...}," fragment for the date
 * range picker. Each range is converted to the selected time zone and written with the .NET
 * pattern. It is then wrapped in a moment(text, jsPattern) call, so the browser parses it back
 * with the matching pattern.
 */
using System;
using System.Collections.Generic;
using System.Text;
using TradingPlatform.BusinessLayer; // DateTimeRange is in the core namespace
using TradingPlatform.BusinessLayer.Utils;
using BusinessLayer = TradingPlatform.BusinessLayer;

namespace DateRangePickerPlugin
{
    internal class RangesBuilder
    {
        private readonly Dictionary<string, string> Ranges;

        public RangesBuilder()
        {
            this.Ranges = new Dictionary<string, string>();
        }
        public RangesBuilder AddRanges(Dictionary<string, DateTimeRange> ranges,DateFormatContainer dateFormat)
        {
            foreach (var pair in ranges)
            {
                this.AddRange(pair.Key, pair.Value,dateFormat);
            }

            return this;
        }

        public RangesBuilder AddRange(string Name, DateTimeRange range, DateFormatContainer  dateFormat)
        {
            var from=BusinessLayer.Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(range.From);
            var to = BusinessLayer.Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(range.To);

            // Dictionary.Add throws ArgumentException when Name is already present.
            this.Ranges.Add(Name,
                 $"[moment('{from.ToString(dateFormat.DotNetFormat, BusinessLayer.Core.Instance.TimeUtils.CultureInfo)}', '{dateFormat.JSFormat}'), " +
                 $"moment('{to.ToString(dateFormat.DotNetFormat, BusinessLayer.Core.Instance.TimeUtils.CultureInfo)}', '{dateFormat.JSFormat}')]");
            return this;
        }

        public string Build()
        {
            var sb = new StringBuilder();

            sb.Append("ranges: {");

            foreach (var pair in this.Ranges)
            {
                // Backslashes are doubled before quotes are escaped, so the backslash added for a
                // quote is not doubled again. For example, "Today's" becomes 'Today\'s'.
                string key = pair.Key.Replace("\\", "\\\\").Replace("'", "\\'");
                sb.Append($"'{key}':{pair.Value},");
            }

            // The trailing comma lets the fragment sit before 'startDate' in
            // DatePickerBuilder.Build. With no ranges, the output is "ranges: {},".
            sb.Append("},");

            return sb.ToString();
        }
    }
}
