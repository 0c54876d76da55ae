#nullable enable

namespace Requests;

/// <summary>
/// Base class for bar requests that may include a partial datapoint.
/// </summary>
internal abstract class PeriodBarsRequest : HistoryRequest
{
    public int IncludePartialDatapoint { get; set; }

    public override FeedResponseType ResponceType => FeedResponseType.PeriodBars;

    /// <summary>
    /// datapointsPerSend is passed on to the base, unlike the tick and interval requests, which
    /// keep the 2,500 default.
    /// </summary>
    public PeriodBarsRequest(string symbol, int maxDatapoints = 0, int dataDirection = 1, int datapointsPerSend = 2_500, int includePartialDatapoint = 1) : base(symbol, maxDatapoints, dataDirection, datapointsPerSend)
    {
        IncludePartialDatapoint = includePartialDatapoint;
    }
}
