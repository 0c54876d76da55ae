/*
 * Builds the command text for all ticks between a begin and an end date-time, both formatted with
 * DateTimeFormat under the invariant culture; the dates cannot change after construction.
 */
#nullable enable

namespace Requests;

/// <summary>
/// Ticks. All datapoints between date/time spans.
/// </summary>
internal class TicksByRangeRequest : HistoryRequest
{
    /// <summary>
    /// These are private and set only to empty strings, so the two filter-time fields in RawData
    /// are always empty.
    /// </summary>
    private string BeginFilterTime { get; set; }

    private string EndFilterTime { get; set; }

    public override FeedResponseType ResponceType => FeedResponseType.Ticks;

    public DateTime BeginDateBeginTime { get; private set; }

    public DateTime EndDateEndTime { get; private set; }

    /// <summary>
    /// MaxDatapoints sits between the end date and the empty filter fields, and a value of 0 is
    /// passed through unchanged.
    /// </summary>
    public override string RawData => $"{Strings.TicksByRangeCommand()}{Symbol}{Strings.FieldSeparator()}{BeginDateBeginTime.ToString(Strings.DateTimeFormat(), System.Globalization.CultureInfo.InvariantCulture)}{Strings.FieldSeparator()}{EndDateEndTime.ToString(Strings.DateTimeFormat(), System.Globalization.CultureInfo.InvariantCulture)}{Strings.FieldSeparator()}{MaxDatapoints}{Strings.FieldSeparator()}{BeginFilterTime}{Strings.FieldSeparator()}{EndFilterTime}{Strings.FieldSeparator()}{DataDirection}{Strings.FieldSeparator()}{RequestId}{Strings.FieldSeparator()}{DatapointsPerSend}";

    public TicksByRangeRequest(string symbol, DateTime beginDateBeginTime, DateTime endDateEndTime, int maxDatapoints = 0, int dataDirection = 1) : base(symbol, maxDatapoints, dataDirection)
    {
        // DateTime's default value counts as missing and throws; the dates are not compared, so a
        // begin after the end is accepted.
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
        BeginFilterTime = string.Empty;
        EndFilterTime = string.Empty;
    }
}
