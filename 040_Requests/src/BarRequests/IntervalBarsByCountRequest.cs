/*
 * Builds the command text for the last N interval bars of a symbol, joining the command prefix and
 * the inherited fields with the field separator.
 */
#nullable enable

namespace BarRequests;

/// <summary>
/// Interval bars. Last N intervals.
/// </summary>
internal class IntervalBarsByCountRequest : Requests.IntervalBarsRequest
{
    public override string RawData => $"{Strings.IntervalBarsByCountCommand()}{Symbol}{Strings.FieldSeparator()}{Interval}{Strings.FieldSeparator()}{MaxDatapoints}{Strings.FieldSeparator()}{DataDirection}{Strings.FieldSeparator()}{RequestId}{Strings.FieldSeparator()}{DatapointsPerSend}{Strings.FieldSeparator()}{IntervalType}{Strings.FieldSeparator()}{LabelAtBeginning}";

    public IntervalBarsByCountRequest(string symbol, int interval, int maxDatapoints, int dataDirection = 1, string intervalType = "s", int labelAtBeginning = 1) : base(symbol, interval, maxDatapoints, dataDirection, intervalType, labelAtBeginning)
    {
        // The base constructors run first, so an empty symbol or a bad interval is reported before
        // a zero or negative count is.
        if (maxDatapoints <= 0)
        {
            throw new ArgumentException(Strings.MaxDatapointsMessage());
        }
    }
}
