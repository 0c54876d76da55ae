// Stand-in for the ForexConnect .NET API (fxcore2): responses, their readers and the table rows 073_FXCMVendor reads.
// A response holds rows; each reader reads the rows of its kind. Rows are records, so the server hands out copies.
namespace fxcore2
{
    public enum O2GResponseType { GetOffers, GetAccounts, GetOrders, GetTrades, GetClosedTrades, GetMessages, TablesUpdates, MarketDataSnapshot, CreateOrderResponse, SystemProperties }

    public class O2GResponse
    {
        public O2GResponse(O2GResponseType type, string requestId = null) { Type = type; RequestID = requestId; }
        public O2GResponseType Type { get; }
        public string RequestID { get; }
        /// <summary>The rows (or, for updates, (table, update type, row) entries; for snapshots, candles).</summary>
        public List<object> Rows { get; } = new();
        /// <summary>The system properties, for a SystemProperties response.</summary>
        public Dictionary<string, string> Properties { get; } = new();
        /// <summary>The order id, for a CreateOrderResponse.</summary>
        public string OrderID { get; set; }
    }

    public class O2GTableReader<T>
    {
        private readonly List<T> rows;
        internal O2GTableReader(O2GResponse response) => rows = response.Rows.OfType<T>().ToList();
        public int Count => rows.Count;
        public T getRow(int index) => rows[index];
    }

    public sealed class O2GAccountsTableReader : O2GTableReader<O2GAccountRow> { internal O2GAccountsTableReader(O2GResponse r) : base(r) { } }
    public sealed class O2GOffersTableReader : O2GTableReader<O2GOfferRow> { internal O2GOffersTableReader(O2GResponse r) : base(r) { } }
    public sealed class O2GOrdersTableReader : O2GTableReader<O2GOrderRow> { internal O2GOrdersTableReader(O2GResponse r) : base(r) { } }
    public sealed class O2GTradesTableReader : O2GTableReader<O2GTradeRow> { internal O2GTradesTableReader(O2GResponse r) : base(r) { } }
    public sealed class O2GClosedTradesTableReader : O2GTableReader<O2GClosedTradeRow> { internal O2GClosedTradesTableReader(O2GResponse r) : base(r) { } }

    /// <summary>One row of a table-updates response.</summary>
    public record O2GTableUpdate(O2GTableType Table, O2GTableUpdateType UpdateType, object Row);

    public class O2GTablesUpdatesReader
    {
        private readonly List<O2GTableUpdate> updates;
        internal O2GTablesUpdatesReader(O2GResponse response) => updates = response.Rows.OfType<O2GTableUpdate>().ToList();
        public int Count => updates.Count;
        public O2GTableType getUpdateTable(int index) => updates[index].Table;
        public O2GTableUpdateType getUpdateType(int index) => updates[index].UpdateType;
        public O2GOfferRow getOfferRow(int index) => updates[index].Row as O2GOfferRow;
        public O2GAccountRow getAccountRow(int index) => updates[index].Row as O2GAccountRow;
        public O2GOrderRow getOrderRow(int index) => updates[index].Row as O2GOrderRow;
        public O2GTradeRow getTradeRow(int index) => updates[index].Row as O2GTradeRow;
        public O2GMessageRow getMessageRow(int index) => updates[index].Row as O2GMessageRow;
    }

    /// <summary>One candle (or tick, with equal open/high/low/close) of a market-data snapshot.</summary>
    public record O2GCandle(DateTime Date, double BidOpen, double BidHigh, double BidLow, double BidClose, double AskOpen, double AskHigh, double AskLow, double AskClose, int Volume);

    public class O2GMarketDataSnapshotResponseReader
    {
        private readonly List<O2GCandle> candles;
        internal O2GMarketDataSnapshotResponseReader(O2GResponse response) => candles = response.Rows.OfType<O2GCandle>().OrderBy(c => c.Date).ToList();
        public int Count => candles.Count;
        public DateTime getDate(int i) => candles[i].Date;
        public double getBid(int i) => candles[i].BidClose;
        public double getAsk(int i) => candles[i].AskClose;
        public double getBidOpen(int i) => candles[i].BidOpen;
        public double getBidHigh(int i) => candles[i].BidHigh;
        public double getBidLow(int i) => candles[i].BidLow;
        public double getBidClose(int i) => candles[i].BidClose;
        public double getAskOpen(int i) => candles[i].AskOpen;
        public double getAskHigh(int i) => candles[i].AskHigh;
        public double getAskLow(int i) => candles[i].AskLow;
        public double getAskClose(int i) => candles[i].AskClose;
        public int getVolume(int i) => candles[i].Volume;
    }

    public class O2GOrderResponseReader
    {
        internal O2GOrderResponseReader(O2GResponse response) => OrderID = response.OrderID;
        public string OrderID { get; }
    }

    public class O2GSystemPropertiesReader
    {
        internal O2GSystemPropertiesReader(O2GResponse response) => Properties = new Dictionary<string, string>(response.Properties);
        public IDictionary<string, string> Properties { get; }
    }

    /// <summary>Makes the reader of a response; null when the response is of another kind.</summary>
    public class O2GResponseReaderFactory
    {
        public O2GAccountsTableReader createAccountsTableReader(O2GResponse r) => Is(r, O2GResponseType.GetAccounts) ? new(r) : null;
        public O2GOffersTableReader createOffersTableReader(O2GResponse r) => Is(r, O2GResponseType.GetOffers) ? new(r) : null;
        public O2GOrdersTableReader createOrdersTableReader(O2GResponse r) => Is(r, O2GResponseType.GetOrders) ? new(r) : null;
        public O2GTradesTableReader createTradesTableReader(O2GResponse r) => Is(r, O2GResponseType.GetTrades) ? new(r) : null;
        public O2GClosedTradesTableReader createClosedTradesTableReader(O2GResponse r) => Is(r, O2GResponseType.GetClosedTrades) ? new(r) : null;
        public O2GTablesUpdatesReader createTablesUpdatesReader(O2GResponse r) => Is(r, O2GResponseType.TablesUpdates) ? new(r) : null;
        public O2GMarketDataSnapshotResponseReader createMarketDataSnapshotReader(O2GResponse r) => Is(r, O2GResponseType.MarketDataSnapshot) ? new(r) : null;
        public O2GOrderResponseReader createOrderResponseReader(O2GResponse r) => Is(r, O2GResponseType.CreateOrderResponse) ? new(r) : null;
        public O2GSystemPropertiesReader createSystemPropertiesReader(O2GResponse r) => Is(r, O2GResponseType.SystemProperties) ? new(r) : null;

        private static bool Is(O2GResponse response, O2GResponseType type) => response?.Type == type;
    }

    public record O2GAccountRow
    {
        public string AccountID { get; set; }
        public string AccountName { get; set; }
        public string AccountKind { get; set; }
        public double Balance { get; set; }
        public double M2MEquity { get; set; }
        public double NonTradeEquity { get; set; }
        public int AmountLimit { get; set; }
        public int BaseUnitSize { get; set; }
        public string MaintenanceType { get; set; }
        public bool MaintenanceFlag { get; set; }
        public string MarginCallFlag { get; set; }
        public DateTime LastMarginCallDate { get; set; }
        public double HedgeMarginPCT { get; set; }
        public string LeverageProfileID { get; set; }
    }

    public record O2GOfferRow
    {
        public string OfferID { get; set; }
        public string Instrument { get; set; }
        public O2GInstrumentType InstrumentType { get; set; }
        public string ContractCurrency { get; set; }
        public double PointSize { get; set; }
        public double ContractMultiplier { get; set; }
        public int Digits { get; set; }
        public string SubscriptionStatus { get; set; }
        public double Bid { get; set; }
        public double Ask { get; set; }
        public double High { get; set; }
        public double Low { get; set; }
        public DateTime Time { get; set; }
    }

    public record O2GOrderRow
    {
        public string OrderID { get; set; }
        public string AccountID { get; set; }
        public string OfferID { get; set; }
        public string ContingentOrderID { get; set; }
        public string TradeID { get; set; }
        public string Type { get; set; }
        public string Status { get; set; }
        public DateTime StatusTime { get; set; }
        public string BuySell { get; set; }
        public double Rate { get; set; }
        public double ExecutionRate { get; set; }
        public int OriginAmount { get; set; }
        public int FilledAmount { get; set; }
        public string TimeInForce { get; set; }
        public DateTime ExpireDate { get; set; }
        public string RequestTXT { get; set; }
    }

    public record O2GTradeRow
    {
        public string TradeID { get; set; }
        public string AccountID { get; set; }
        public string OfferID { get; set; }
        public int Amount { get; set; }
        public string BuySell { get; set; }
        public double OpenRate { get; set; }
        public DateTime OpenTime { get; set; }
        public string OpenOrderID { get; set; }
        public string OpenOrderRequestTXT { get; set; }
        public double Commission { get; set; }
    }

    public record O2GClosedTradeRow
    {
        public string AccountID { get; set; }
        public string OfferID { get; set; }
        public int Amount { get; set; }
        public string BuySell { get; set; }
        public string TradeIDOrigin { get; set; }
        public string TradeIDRemain { get; set; }
        public string OpenOrderID { get; set; }
        public double OpenRate { get; set; }
        public DateTime OpenTime { get; set; }
        public string OpenOrderRequestTXT { get; set; }
        public string CloseOrderID { get; set; }
        public double CloseRate { get; set; }
        public DateTime CloseTime { get; set; }
        public string CloseOrderRequestTXT { get; set; }
        public double GrossPL { get; set; }
        public double Commission { get; set; }
    }

    public class O2GMessageRow
    {
        public string Subject { get; set; }
        public string Text { get; set; }
    }
}
