namespace Requests
{
    /// <summary>
    /// The concrete daily/weekly/monthly bar requests over the part's PeriodBarsRequest (the part holds only the base),
    /// in the shape of its other history requests: command, symbol, fields, request id.
    /// </summary>
    internal sealed class DailyBarsByRangeRequest : PeriodBarsRequest
    {
        public DateTime BeginDate { get; }
        public DateTime EndDate { get; }

        public DailyBarsByRangeRequest(string symbol, DateTime beginDate, DateTime endDate, int maxDatapoints = 0, int dataDirection = 1) : base(symbol, maxDatapoints, dataDirection)
        {
            BeginDate = beginDate;
            EndDate = endDate;
        }

        public override string RawData => $"{Strings.DailyBarsByRangeCommand()}{Symbol}{Strings.FieldSeparator()}{BeginDate.ToString(Strings.DateTimeFormat(), System.Globalization.CultureInfo.InvariantCulture)}{Strings.FieldSeparator()}{EndDate.ToString(Strings.DateTimeFormat(), System.Globalization.CultureInfo.InvariantCulture)}{Strings.FieldSeparator()}{MaxDatapoints}{Strings.FieldSeparator()}{DataDirection}{Strings.FieldSeparator()}{RequestId}{Strings.FieldSeparator()}{DatapointsPerSend}";
    }

    internal sealed class WeeklyBarsRequest : PeriodBarsRequest
    {
        public WeeklyBarsRequest(string symbol, int maxDatapoints, int dataDirection, int includePartialDatapoint) : base(symbol, maxDatapoints, dataDirection, includePartialDatapoint: includePartialDatapoint)
        {
        }

        public override string RawData => $"{Strings.WeeklyBarsCommand()}{Symbol}{Strings.FieldSeparator()}{MaxDatapoints}{Strings.FieldSeparator()}{DataDirection}{Strings.FieldSeparator()}{RequestId}{Strings.FieldSeparator()}{DatapointsPerSend}{Strings.FieldSeparator()}{IncludePartialDatapoint}";
    }

    internal sealed class MonthlyBarsRequest : PeriodBarsRequest
    {
        public MonthlyBarsRequest(string symbol, int maxDatapoints, int dataDirection, int includePartialDatapoint) : base(symbol, maxDatapoints, dataDirection, includePartialDatapoint: includePartialDatapoint)
        {
        }

        public override string RawData => $"{Strings.MonthlyBarsCommand()}{Symbol}{Strings.FieldSeparator()}{MaxDatapoints}{Strings.FieldSeparator()}{DataDirection}{Strings.FieldSeparator()}{RequestId}{Strings.FieldSeparator()}{DatapointsPerSend}{Strings.FieldSeparator()}{IncludePartialDatapoint}";
    }

    /// <summary>Streaming news headlines on/off (level 1 channel).</summary>
    internal sealed class NewsOnRequest : CommandRequest
    {
        public override FeedSocketType SocketType => FeedSocketType.Level1;

        public override string RawData => Strings.NewsOnCommand();
    }

    internal sealed class NewsOffRequest : CommandRequest
    {
        public override FeedSocketType SocketType => FeedSocketType.Level1;

        public override string RawData => Strings.NewsOffCommand();
    }
}
