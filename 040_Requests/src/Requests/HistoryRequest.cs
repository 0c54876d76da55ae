/*
 * Holds the fields shared by historical requests, which are all sent on the lookup socket; derived
 * classes build RawData from these fields.
 */
#nullable enable

namespace Requests;

/// <summary>
/// Base class for historical data requests.
/// </summary>
internal abstract class HistoryRequest : RequestBase
{
    public override FeedSocketType SocketType => FeedSocketType.Lookup;

    public string Symbol { get; set; }

    public int MaxDatapoints { get; private set; }

    public int DataDirection { get; private set; }

    public int DatapointsPerSend { get; private set; }

    public HistoryRequest(string symbol, int maxDatapoints = 0, int dataDirection = 1, int datapointsPerSend = 2_500)
    {
        // Symbol is checked only here; its public setter can later assign any value, including
        // null.
        if (string.IsNullOrEmpty(symbol))
        {
            throw new ArgumentException(Strings.SymbolRequiredMessage());
        }

        Symbol = symbol;
        MaxDatapoints = maxDatapoints;
        DataDirection = dataDirection;
        DatapointsPerSend = datapointsPerSend;
    }
}
