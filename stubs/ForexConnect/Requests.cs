// Stand-in for the ForexConnect .NET API (fxcore2): requests (table refreshes, orders as value maps, market-data
// snapshots) and the server's timeframes. Each request gets its own id; an order request needs a Command. The
// session hands them to the in-process server (ForexConnectServer), which answers them.
namespace fxcore2
{
    public class O2GRequest
    {
        private static long lastId;

        internal O2GRequest(string command, IReadOnlyDictionary<O2GRequestParamsEnum, object> parameters = null)
        {
            RequestID = Interlocked.Increment(ref lastId).ToString();
            Command = command;
            Parameters = parameters ?? new Dictionary<O2GRequestParamsEnum, object>();
        }

        public string RequestID { get; }
        internal string Command { get; }
        internal IReadOnlyDictionary<O2GRequestParamsEnum, object> Parameters { get; }
        internal O2GTableType Table { get; init; }
        internal string Instrument { get; init; }
        internal O2GTimeframe Timeframe { get; init; }
        internal int MaxBars { get; init; }
        internal DateTime From { get; set; }
        internal DateTime To { get; set; }

        internal string Get(O2GRequestParamsEnum name) => Parameters.TryGetValue(name, out var value) ? Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture) : null;
    }

    public class O2GValueMap
    {
        internal readonly Dictionary<O2GRequestParamsEnum, object> Values = new();

        public void setString(O2GRequestParamsEnum name, string value) => Values[name] = value;
        public void setInt(O2GRequestParamsEnum name, int value) => Values[name] = value;
        public void setDouble(O2GRequestParamsEnum name, double value) => Values[name] = value;
    }

    public class O2GTimeframe
    {
        public O2GTimeframe(string id, O2GTimeframeUnit unit, int size) { ID = id; Unit = unit; Size = size; }
        public string ID { get; }
        public O2GTimeframeUnit Unit { get; }
        public int Size { get; }
    }

    public class O2GRequestFactory
    {
        private string lastError = string.Empty;

        internal O2GRequestFactory(IEnumerable<O2GTimeframe> timeframes) => Timeframes = timeframes.ToList();

        public IReadOnlyList<O2GTimeframe> Timeframes { get; }

        public string getLastError() => lastError;

        public O2GValueMap createValueMap() => new();

        public O2GRequest createRefreshTableRequest(O2GTableType table) => new("Refresh") { Table = table };

        public O2GRequest createRefreshTableRequestByAccount(O2GTableType table, string accountId)
            => new("Refresh", new Dictionary<O2GRequestParamsEnum, object> { [O2GRequestParamsEnum.AccountID] = accountId }) { Table = table };

        /// <summary>An order request from a value map; null (with the reason in getLastError) when it has no command.</summary>
        public O2GRequest createOrderRequest(O2GValueMap valueMap)
        {
            if (!valueMap.Values.TryGetValue(O2GRequestParamsEnum.Command, out var command) || string.IsNullOrEmpty(command as string))
            {
                lastError = "The value map has no command";
                return null;
            }
            lastError = string.Empty;
            return new O2GRequest((string)command, new Dictionary<O2GRequestParamsEnum, object>(valueMap.Values));
        }

        public O2GRequest createMarketDataSnapshotRequestInstrument(string instrument, O2GTimeframe timeframe, int maxBars)
        {
            if (timeframe == null || maxBars <= 0)
            {
                lastError = "A timeframe and a positive bar count are required";
                return null;
            }
            return new O2GRequest("MarketDataSnapshot") { Instrument = instrument, Timeframe = timeframe, MaxBars = maxBars };
        }

        public void fillMarketDataSnapshotRequestTime(O2GRequest request, DateTime from, DateTime to, bool isIncludeWeekends, O2GCandleOpenPriceMode openPriceMode)
        {
            request.From = from;
            request.To = to;
        }
    }
}
