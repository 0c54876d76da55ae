/*
 * Builds the command text for the last N ticks of a symbol, with 2,500 datapoints per send taken
 * from the base default.
 */
#nullable enable

namespace Requests;

/// <summary>
/// Ticks. Last N datapoints.
/// </summary>
internal class TicksByCountRequest : HistoryRequest
{
    public override FeedResponseType ResponceType => FeedResponseType.Ticks;

    public override string RawData => $"{Strings.TicksByCountCommand()}{Symbol}{Strings.FieldSeparator()}{MaxDatapoints}{Strings.FieldSeparator()}{DataDirection}{Strings.FieldSeparator()}{RequestId}{Strings.FieldSeparator()}{DatapointsPerSend}";

    public TicksByCountRequest(string symbol, int maxDatapoints, int dataDirection = 1) : base(symbol, maxDatapoints, dataDirection)
    {
        // Checks the property the base just set, which equals maxDatapoints; a value of 0 or less
        // throws.
        if (MaxDatapoints <= 0)
        {
            throw new ArgumentException(Strings.MaxDatapointsMessage());
        }
    }
}
