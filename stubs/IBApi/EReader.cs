// Stands in for the broker socket client library's reader: a thread reads frames from the socket, queues them and
// raises the signal; processMsgs decodes the queued frames into EWrapper callbacks.
using System.Collections.Concurrent;
using System.Globalization;

namespace IBApi;

public class EReader
{
    private readonly EClientSocket socket;
    private readonly EReaderMonitorSignal signal;
    private readonly ConcurrentQueue<string[]> queue = new();

    public EReader(EClientSocket socket, EReaderMonitorSignal signal)
    {
        this.socket = socket;
        this.signal = signal;
    }

    public void Start()
    {
        new Thread(() =>
        {
            while (socket.IsConnected())
            {
                string[] frame;
                try { frame = socket.ReadFrame(); }
                catch (Exception) { frame = null; }
                if (frame == null)
                {
                    socket.CloseAfterRead();
                    signal.issueSignal();
                    socket.Wrapper.connectionClosed();
                    return;
                }
                queue.Enqueue(frame);
                signal.issueSignal();
            }
        }) { IsBackground = true, Name = "EReader" }.Start();
    }

    public void processMsgs()
    {
        while (queue.TryDequeue(out var f))
            Dispatch(f);
    }

    private static int I(string s) => int.Parse(s, CultureInfo.InvariantCulture);
    private static double D(string s) => double.Parse(s, CultureInfo.InvariantCulture);
    private static decimal M(string s) => decimal.Parse(s, CultureInfo.InvariantCulture);

    private void Dispatch(string[] f)
    {
        var w = socket.Wrapper;
        switch (f[0])
        {
            case "nextValidId": w.nextValidId(I(f[1])); break;
            case "managedAccounts": w.managedAccounts(f[1]); break;
            case "currentTime": w.currentTime(long.Parse(f[1], CultureInfo.InvariantCulture)); break;
            case "error": w.error(I(f[1]), I(f[2]), f[3], f.Length > 4 ? f[4] : ""); break;
            case "contractDetails":
                var cd = new ContractDetails { Contract = Contract.Read(f, 2) };
                cd.MarketName = f[14]; cd.MinTick = D(f[15]); cd.LongName = f[16]; cd.TimeZoneId = f[17];
                w.contractDetails(I(f[1]), cd);
                break;
            case "contractDetailsEnd": w.contractDetailsEnd(I(f[1])); break;
            case "tickPrice": w.tickPrice(I(f[1]), I(f[2]), D(f[3]), new TickAttrib()); break;
            case "tickSize": w.tickSize(I(f[1]), I(f[2]), M(f[3])); break;
            case "historicalData":
                w.historicalData(I(f[1]), new Bar(f[2], D(f[3]), D(f[4]), D(f[5]), D(f[6]), M(f[7]), I(f[8]), M(f[9])));
                break;
            case "historicalDataEnd": w.historicalDataEnd(I(f[1]), f[2], f[3]); break;
            case "updatePortfolio":
                w.updatePortfolio(Contract.Read(f, 1), M(f[13]), D(f[14]), D(f[15]), D(f[16]), D(f[17]), D(f[18]), f[19]);
                break;
            case "orderStatus":
                w.orderStatus(I(f[1]), f[2], M(f[3]), M(f[4]), D(f[5]), long.Parse(f[6], CultureInfo.InvariantCulture), I(f[7]), D(f[8]), I(f[9]), f[10], D(f[11]));
                break;
            case "updateAccountValue": w.updateAccountValue(f[1], f[2], f[3], f[4]); break;
            case "pnlSingle": w.pnlSingle(I(f[1]), M(f[2]), D(f[3]), D(f[4]), D(f[5]), D(f[6])); break;
        }
    }
}
