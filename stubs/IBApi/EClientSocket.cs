// Stands in for the broker socket client library's client: connects to the gateway, does the handshake
// ("connect", version, clientId → "serverInfo", version, time) and sends each request as one frame.
using System.Buffers.Binary;
using System.Globalization;
using System.Net.Sockets;
using System.Text;

namespace IBApi;

public class EClientSocket
{
    private const int ClientVersion = 1;
    private readonly object sendLock = new();
    private TcpClient tcp;
    private NetworkStream stream;
    private volatile bool connected;

    public EWrapper Wrapper { get; }
    public EReaderMonitorSignal Signal { get; }
    public int ServerVersion { get; private set; }
    public string ServerTime { get; private set; }

    public EClientSocket(EWrapper wrapper, EReaderMonitorSignal signal)
    {
        Wrapper = wrapper;
        Signal = signal;
    }

    public bool IsConnected() => connected;

    public void eConnect(string host, int port, int clientId)
    {
        if (connected)
            return;
        try
        {
            tcp = new TcpClient();
            tcp.Connect(host, port);
            stream = tcp.GetStream();
            connected = true;
            Send("connect", ClientVersion, clientId);
            var info = ReadFrame();
            if (info == null || info[0] != "serverInfo")
                throw new IOException("No server info from the gateway");
            ServerVersion = int.Parse(info[1], CultureInfo.InvariantCulture);
            ServerTime = info[2];
            Wrapper.connectAck();
        }
        catch (Exception ex)
        {
            connected = false;
            tcp?.Dispose();
            Wrapper.error(ex);
        }
    }

    public void eDisconnect()
    {
        if (!connected)
            return;
        connected = false;
        tcp?.Dispose();
        Wrapper.connectionClosed();
    }

    internal void CloseAfterRead()
    {
        connected = false;
        tcp?.Dispose();
    }

    internal string[] ReadFrame()
    {
        var head = new byte[4];
        if (!ReadExactly(head))
            return null;
        var body = new byte[BinaryPrimitives.ReadInt32BigEndian(head)];
        if (!ReadExactly(body))
            return null;
        return Encoding.UTF8.GetString(body).Split('\0');
    }

    private bool ReadExactly(byte[] buffer)
    {
        int read = 0;
        while (read < buffer.Length)
        {
            int n = stream.Read(buffer, read, buffer.Length - read);
            if (n <= 0)
                return false;
            read += n;
        }
        return true;
    }

    private static string Field(object o) => o switch
    {
        null => "",
        bool b => b ? "1" : "0",
        IFormattable f => f.ToString(null, CultureInfo.InvariantCulture),
        _ => o.ToString()
    };

    private void Send(string name, params object[] fields)
    {
        if (!connected)
        {
            Wrapper.error(-1, 504, "Not connected", "");
            return;
        }
        var list = new List<string> { name };
        foreach (var f in fields)
        {
            if (f is Contract c) list.AddRange(c.Write());
            else if (f is IEnumerable<TagValue> tags) list.Add(string.Join(";", tags.Select(t => t.Tag + "=" + t.Value)));
            else list.Add(Field(f));
        }
        var body = Encoding.UTF8.GetBytes(string.Join('\0', list));
        var frame = new byte[4 + body.Length];
        BinaryPrimitives.WriteInt32BigEndian(frame, body.Length);
        body.CopyTo(frame, 4);
        lock (sendLock)
        {
            try { stream.Write(frame); }
            catch (Exception ex) { Wrapper.error(ex); }
        }
    }

    public void reqAccountUpdates(bool subscribe, string acctCode) => Send("reqAccountUpdates", subscribe, acctCode);
    public void reqPositions() => Send("reqPositions");
    public void reqAccountUpdatesMulti(int reqId, string account, string modelCode, bool ledgerAndNLV) => Send("reqAccountUpdatesMulti", reqId, account, modelCode, ledgerAndNLV);
    public void reqPositionsMulti(int reqId, string account, string modelCode) => Send("reqPositionsMulti", reqId, account, modelCode);
    public void cancelPositionsMulti(int reqId) => Send("cancelPositionsMulti", reqId);
    public void reqPnL(int reqId, string account, string modelCode) => Send("reqPnL", reqId, account, modelCode);
    public void cancelPnL(int reqId) => Send("cancelPnL", reqId);
    public void reqPnLSingle(int reqId, string account, string modelCode, int conId) => Send("reqPnLSingle", reqId, account, modelCode, conId);
    public void cancelPnLSingle(int reqId) => Send("cancelPnLSingle", reqId);
    public void reqContractDetails(int reqId, Contract contract) => Send("reqContractDetails", reqId, contract);
    public void reqIds(int numIds) => Send("reqIds", numIds);
    public void placeOrder(int id, Contract contract, Order order) =>
        Send("placeOrder", id, contract, order.Action, order.TotalQuantity, order.OrderType, order.LmtPrice, order.AuxPrice, order.Tif, order.Account);
    public void cancelOrder(int orderId, OrderCancel orderCancel) => Send("cancelOrder", orderId, orderCancel?.ManualOrderCancelTime);
    public void reqHistoricalData(int tickerId, Contract contract, string endDateTime, string durationStr, string barSizeSetting, string whatToShow,
        int useRTH, int formatDate, bool keepUpToDate, List<TagValue> chartOptions) =>
        Send("reqHistoricalData", tickerId, contract, endDateTime, durationStr, barSizeSetting, whatToShow, useRTH, formatDate, keepUpToDate, chartOptions);
    public void cancelHistoricalData(int reqId) => Send("cancelHistoricalData", reqId);
    public void reqMktData(int tickerId, Contract contract, string genericTickList, bool snapshot, bool regulatorySnapshot, List<TagValue> options) =>
        Send("reqMktData", tickerId, contract, genericTickList, snapshot, regulatorySnapshot, options);
    public void cancelMktData(int tickerId) => Send("cancelMktData", tickerId);
    public void reqMarketDepth(int tickerId, Contract contract, int numRows, bool isSmartDepth, List<TagValue> options) =>
        Send("reqMarketDepth", tickerId, contract, numRows, isSmartDepth, options);
    public void cancelMktDepth(int tickerId, bool isSmartDepth) => Send("cancelMktDepth", tickerId, isSmartDepth);
    public void reqExecutions(int reqId, ExecutionFilter filter) => Send("reqExecutions", reqId, filter?.ClientId, filter?.AcctCode, filter?.Time, filter?.Symbol);
    public void reqAutoOpenOrders(bool autoBind) => Send("reqAutoOpenOrders", autoBind);
    public void reqMarketDataType(int marketDataType) => Send("reqMarketDataType", marketDataType);
    public void reqAllOpenOrders() => Send("reqAllOpenOrders");
    public void reqCompletedOrders(bool apiOnly) => Send("reqCompletedOrders", apiOnly);
    public void reqCurrentTime() => Send("reqCurrentTime");
    public void reqSecDefOptParams(int reqId, string underlyingSymbol, string futFopExchange, string underlyingSecType, int underlyingConId) =>
        Send("reqSecDefOptParams", reqId, underlyingSymbol, futFopExchange, underlyingSecType, underlyingConId);
    public void exerciseOptions(int tickerId, Contract contract, int exerciseAction, int exerciseQuantity, string account, int ovrd,
        string manualOrderTime, string customerAccount, bool professionalCustomer) =>
        Send("exerciseOptions", tickerId, contract, exerciseAction, exerciseQuantity, account, ovrd, manualOrderTime, customerAccount, professionalCustomer);
    public void reqHistoricalTicks(int reqId, Contract contract, string startDateTime, string endDateTime, int numberOfTicks, string whatToShow,
        int useRth, bool ignoreSize, List<TagValue> miscOptions) =>
        Send("reqHistoricalTicks", reqId, contract, startDateTime, endDateTime, numberOfTicks, whatToShow, useRth, ignoreSize, miscOptions);
    public void reqAccountSummary(int reqId, string group, string tags) => Send("reqAccountSummary", reqId, group, tags);
    public void setServerLogLevel(int logLevel) => Send("setServerLogLevel", logLevel);
    public void reqMarketRule(int marketRuleId) => Send("reqMarketRule", marketRuleId);
    public void reqNewsProviders() => Send("reqNewsProviders");
    public void reqHistoricalNews(int requestId, int conId, string providerCodes, string startDateTime, string endDateTime, int totalResults, List<TagValue> options) =>
        Send("reqHistoricalNews", requestId, conId, providerCodes, startDateTime, endDateTime, totalResults, options);
    public void reqNewsArticle(int requestId, string providerCode, string articleId, List<TagValue> options) =>
        Send("reqNewsArticle", requestId, providerCode, articleId, options);
    public void reqScannerParameters() => Send("reqScannerParameters");
    public void reqScannerSubscription(int reqId, ScannerSubscription subscription, List<TagValue> options, List<TagValue> filterOptions) =>
        Send("reqScannerSubscription", reqId, subscription?.ScanCode, subscription?.Instrument, subscription?.LocationCode, options, filterOptions);
    public void reqHeadTimestamp(int tickerId, Contract contract, string whatToShow, int useRTH, int formatDate) =>
        Send("reqHeadTimestamp", tickerId, contract, whatToShow, useRTH, formatDate);
}
