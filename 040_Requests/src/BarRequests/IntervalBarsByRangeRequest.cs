/*
 * Builds the command text for all interval bars between a begin and an end date-time, formatting
 * both with DateTimeFormat under the invariant culture so the text does not vary with the
 * machine's locale.
 */
#nullable enable

namespace BarRequests;

/// <summary>
/// Interval bars. All intervals between date/time spans.
/// </summary>
internal class IntervalBarsByRangeRequest : Requests.IntervalBarsRequest
{
    /// <summary>
    /// The two filter-time fields are always empty strings, so the text carries two adjacent
    /// separators at that position; MaxDatapoints defaults to 0 and is not checked.
    /// </summary>
    public override string RawData => $"{Strings.IntervalBarsByRangeCommand()}{Symbol}{Strings.FieldSeparator()}{Interval}{Strings.FieldSeparator()}{BeginDateBeginTime.ToString(Strings.DateTimeFormat(), System.Globalization.CultureInfo.InvariantCulture)}{Strings.FieldSeparator()}{EndDateEndTime.ToString(Strings.DateTimeFormat(), System.Globalization.CultureInfo.InvariantCulture)}{Strings.FieldSeparator()}{MaxDatapoints}{Strings.FieldSeparator()}{BeginFilterTime}{Strings.FieldSeparator()}{EndFilterTime}{Strings.FieldSeparator()}{DataDirection}{Strings.FieldSeparator()}{RequestId}{Strings.FieldSeparator()}{DatapointsPerSend}{Strings.FieldSeparator()}{IntervalType}{Strings.FieldSeparator()}{LabelAtBeginning}";

    private string BeginFilterTime { get; set; }

    private string EndFilterTime { get; set; }

    public DateTime BeginDateBeginTime { get; private set; }

    public DateTime EndDateEndTime { get; private set; }

    public IntervalBarsByRangeRequest(string symbol, int interval, DateTime beginDateBeginTime, DateTime endDateEndTime, int maxDatapoints = 0, int dataDirection = 1, string intervalType = "s", int labelAtBeginning = 1) : base(symbol, interval, maxDatapoints, dataDirection, intervalType, labelAtBeginning)
    {
        // DateTime's default value (DateTime.MinValue) counts as missing and throws; the two dates
        // are not compared with each other.
        if (beginDateBeginTime == default(DateTime))
        {
            throw new ArgumentException(Strings.BeginDateRequiredMessage());
        }

        if (endDateEndTime == default(DateTime))
        {
            throw new ArgumentException(Strings.EndDateRequiredMessage());
        }

        BeginDateBeginTime = beginDateBeginTime;
        EndDateEndTime = endDateEndTime;
        // Both are set to empty here, so the interpolated filter fields are never null.
        BeginFilterTime = string.Empty;
        EndFilterTime = string.Empty;
    }
}
