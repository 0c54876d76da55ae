// Stands in for: the LMAX broker's FIX 4.4 gateways (order entry and market data) as 060's LMAXFixClient talks to
// them: a plain-TCP acceptor on 127.0.0.1 (free port) taking the logon of the broker's user (tags 553/554) on the
// trade session (server comp id LMXBD) and the market data session (LMXBDM), and answering a trade capture report
// request with the broker's fills between the request's two transact times (an ack with their count, then one report
// a fill, the last one flagged).
using System.Net;
using System.Net.Sockets;
using QuickFix;
using QuickFix.Fields;
using QuickFix.Store;
using Message = QuickFix.Message;

namespace LmaxServer;

public sealed class LmaxFixGateway : IApplication, IDisposable
{
    public const string TradeCompId = "LMXBD";
    public const string MarketDataCompId = "LMXBDM";

    private readonly LmaxBroker broker;
    private readonly string username;
    private readonly string password;
    private readonly ThreadedSocketAcceptor acceptor;
    private readonly string dictionaryPath;

    public LmaxFixGateway(LmaxBroker broker, string username, string password)
    {
        this.broker = broker;
        this.username = username;
        this.password = password;

        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        Port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();

        // The broker's dialect of FIX 4.4: a trade capture report request's dates are transact times alone, so its
        // NoDates entries begin with TransactTime (the standard's begin with TradeDate).
        string xml = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "FIX44.xml"));
        int request = xml.IndexOf("msgtype=\"AD\"", StringComparison.Ordinal);
        int dates = xml.IndexOf("<group name=\"NoDates\"", request, StringComparison.Ordinal);
        int end = xml.IndexOf("</group>", dates, StringComparison.Ordinal);
        xml = xml[..dates] + xml[dates..end].Replace("<field name=\"TradeDate\" required=\"N\" />", "").Replace("<field name=\"TransactTime\" required=\"N\" />",
            "<field name=\"TransactTime\" required=\"N\" /><field name=\"TradeDate\" required=\"N\" />") + xml[end..];
        dictionaryPath = Path.Combine(Path.GetTempPath(), $"lmax-fix44-{Guid.NewGuid():N}.xml");
        File.WriteAllText(dictionaryPath, xml);

        var settings = new SessionSettings();
        foreach (string compId in new[] { TradeCompId, MarketDataCompId })
        {
            var dictionary = new SettingsDictionary();
            dictionary.SetString(SessionSettings.CONNECTION_TYPE, "acceptor");
            dictionary.SetString(SessionSettings.SOCKET_ACCEPT_HOST, "127.0.0.1");
            dictionary.SetLong(SessionSettings.SOCKET_ACCEPT_PORT, Port);
            dictionary.SetString(SessionSettings.START_TIME, "00:00:00");
            dictionary.SetString(SessionSettings.END_TIME, "00:00:00");
            dictionary.SetBool(SessionSettings.USE_DATA_DICTIONARY, true);
            dictionary.SetString(SessionSettings.DATA_DICTIONARY, dictionaryPath);
            dictionary.SetBool(SessionSettings.RESET_ON_LOGON, true);
            settings.Set(new SessionID(Values.BeginString_FIX44, compId, username), dictionary);
        }
        acceptor = new ThreadedSocketAcceptor(this, new MemoryStoreFactory(), settings, (QuickFix.Logger.ILogFactory)null, new QuickFix.FIX44.MessageFactory());
        acceptor.Start();
    }

    public int Port { get; }

    public void Dispose()
    {
        acceptor.Stop(true);
        acceptor.Dispose();
        File.Delete(dictionaryPath);
    }

    public void FromAdmin(Message message, SessionID sessionID)
    {
        if (message.Header.GetString(Tags.MsgType) == MsgType.LOGON &&
            (!message.IsSetField(553) || message.GetString(553) != username || !message.IsSetField(554) || message.GetString(554) != password))
            throw new RejectLogon("Incorrect username/password");
    }

    public void FromApp(Message message, SessionID sessionID)
    {
        if (message.Header.GetString(Tags.MsgType) != MsgType.TRADE_CAPTURE_REPORT_REQUEST || sessionID.SenderCompID != TradeCompId)
            return;

        string requestId = message.GetString(Tags.TradeRequestID);
        var times = new List<DateTime>();
        for (int i = 1; i <= message.GetInt(Tags.NoDates); i++)
            times.Add(message.GetGroup(i, Tags.NoDates).GetDateTime(Tags.TransactTime));
        LmaxBroker.Deal[] deals = times.Count == 2 ? broker.FillsBetween(times[0], times[1]) : Array.Empty<LmaxBroker.Deal>();

        var ack = new QuickFix.FIX44.TradeCaptureReportRequestAck(new TradeRequestID(requestId), new TradeRequestType(TradeRequestType.MATCHED_TRADES_MATCHING_CRITERIA_PROVIDED_ON_REQUEST),
            new TradeRequestResult(times.Count == 2 ? TradeRequestResult.SUCCESSFUL : TradeRequestResult.INVALID_OR_UNKNOWN_INSTRUMENT),
            new TradeRequestStatus(times.Count == 2 ? TradeRequestStatus.ACCEPTED : TradeRequestStatus.REJECTED));
        ack.SetField(new TotNumTradeReports(deals.Length));
        Session.SendToTarget(ack, sessionID);

        for (int i = 0; i < deals.Length; i++)
        {
            var execution = deals[i].Execution;
            var report = new QuickFix.FIX44.TradeCaptureReport();
            report.SetField(new TradeRequestID(requestId));
            report.SetField(new TradeReportID(requestId + "-" + (i + 1)));
            report.SetField(new PreviouslyReported(true));
            report.SetField(new Symbol(execution.Order.InstrumentId.ToString()));
            report.SetField(new ExecID(execution.ExecutionId.ToString()));
            report.SetField(new SecondaryExecID(execution.ExecutionId.ToString()));
            report.SetField(new LastQty(Math.Abs(execution.Quantity)));
            report.SetField(new LastPx(execution.Price));
            report.SetField(new TradeDate(deals[i].Time.ToString("yyyyMMdd")));
            report.SetField(new TransactTime(deals[i].Time));
            report.SetField(new SecurityID(execution.Order.InstrumentId.ToString()));
            report.SetField(new SecurityIDSource("8"));
            report.SetField(new LastRptRequested(i == deals.Length - 1));
            var side = new QuickFix.FIX44.TradeCaptureReport.NoSidesGroup();
            side.SetField(new Side(execution.Quantity > 0 ? Side.BUY : Side.SELL));
            side.SetField(new OrderID(execution.Order.OrderId));
            side.SetField(new ClOrdID(execution.Order.InstructionId));
            side.SetField(new Account(deals[i].Account));
            report.AddGroup(side);
            Session.SendToTarget(report, sessionID);
        }
    }

    public void OnCreate(SessionID sessionID) { }

    public void OnLogon(SessionID sessionID) { }

    public void OnLogout(SessionID sessionID) { }

    public void ToAdmin(Message message, SessionID sessionID) { }

    public void ToApp(Message message, SessionID sessionID) { }
}
