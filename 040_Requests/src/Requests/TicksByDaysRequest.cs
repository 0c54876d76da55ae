/*
 * Builds the command text for ticks over the last X days, adding a day count and two filter times
 * to the history fields; MaxDatapoints may stay 0 here.
 */
#nullable enable

namespace Requests;

/// <summary>
/// Ticks. Last N datapoints for last X days.
/// </summary>
internal class TicksByDaysRequest : HistoryRequest
{
    public override FeedResponseType ResponceType => FeedResponseType.Ticks;

    public int MaxDays { get; private set; }

    public DateTime BeginFilterTime { get; private set; }

    public DateTime EndFilterTime { get; private set; }

    /// <summary>
    /// Filter times go through FilterTimeFormat with the current culture, even when left at
    /// DateTime's default value.
    /// </summary>
    public override string RawData => $"{Strings.TicksByDaysCommand()}{Symbol}{Strings.FieldSeparator()}{MaxDays}{Strings.FieldSeparator()}{MaxDatapoints}{Strings.FieldSeparator()}{BeginFilterTime.ToString(Strings.FilterTimeFormat())}{Strings.FieldSeparator()}{EndFilterTime.ToString(Strings.FilterTimeFormat())}{Strings.FieldSeparator()}{DataDirection}{Strings.FieldSeparator()}{RequestId}{Strings.FieldSeparator()}{DatapointsPerSend}";

    public TicksByDaysRequest(string symbol, int maxDays, int maxDatapoints = 0, int dataDirection = 1, DateTime beginFilterTime = default, DateTime endFilterTime = default) : base(symbol, maxDatapoints, dataDirection)
    {
        // The base constructor runs first, so an empty symbol throws before a bad day count does.
        if (maxDays <= 0)
        {
            throw new ArgumentException(Strings.MaxDaysRequiredMessage());
        }

        MaxDays = maxDays;
        BeginFilterTime = beginFilterTime;
        EndFilterTime = endFilterTime;
    }
}
