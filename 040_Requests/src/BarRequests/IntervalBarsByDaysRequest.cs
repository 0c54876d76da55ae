/*
 * Builds the command text for interval bars limited to the last X days, adding a day count and two
 * filter times to the inherited fields; the setters are private, so these values are fixed at
 * construction.
 */
#nullable enable

namespace BarRequests;

/// <summary>
/// Interval bars. Last N intervals for last X days.
/// </summary>
internal class IntervalBarsByDaysRequest : Requests.IntervalBarsRequest
{
    /// <summary>
    /// Filter times are formatted with FilterTimeFormat even when left at DateTime's default value;
    /// MaxDatapoints defaults to 0 here and, unlike in the count request, 0 is not rejected.
    /// </summary>
    public override string RawData => $"{Strings.IntervalBarsByDaysCommand()}{Symbol}{Strings.FieldSeparator()}{Interval}{Strings.FieldSeparator()}{MaxDays}{Strings.FieldSeparator()}{MaxDatapoints}{Strings.FieldSeparator()}{BeginFilterTime.ToString(Strings.FilterTimeFormat())}{Strings.FieldSeparator()}{EndFilterTime.ToString(Strings.FilterTimeFormat())}{Strings.FieldSeparator()}{DataDirection}{Strings.FieldSeparator()}{RequestId}{Strings.FieldSeparator()}{DatapointsPerSend}{Strings.FieldSeparator()}{IntervalType}{Strings.FieldSeparator()}{LabelAtBeginning}";

    public int MaxDays { get; private set; }

    public DateTime BeginFilterTime { get; private set; }

    public DateTime EndFilterTime { get; private set; }

    public IntervalBarsByDaysRequest(string symbol, int interval, int maxDays, int maxDatapoints = 0, int dataDirection = 1, string intervalType = "s", int labelAtBeginning = 1, DateTime beginFilterTime = default, DateTime endFilterTime = default) : base(symbol, interval, maxDatapoints, dataDirection, intervalType, labelAtBeginning)
    {
        // Only the day count is checked here, and a maxDays of 0 or less throws.
        if (maxDays <= 0)
        {
            throw new ArgumentException(Strings.MaxDatapointsMessage());
        }

        MaxDays = maxDays;
        BeginFilterTime = beginFilterTime;
        EndFilterTime = endFilterTime;
    }
}
