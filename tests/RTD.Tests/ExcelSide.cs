using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using AlvoTo.Modules.ServerStream.PacketSeparators;
using AlvoTo.Modules.ServerStream.Sockets;
using ProtoBuf;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD;
using TradingPlatform.RTD.Protocol;
using TradingPlatform.RTD.Server;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RTD.Tests;

/// <summary>
/// The spreadsheet's end of one RTD socket: a listener on 127.0.0.1 accepts it and wraps the accepted socket in an
/// ExcelConnection as RTDConnectionManager.StartConnection does; the test sends connect/disconnect messages and reads
/// the server's messages, framed and serialized as on the wire.
/// </summary>
public sealed class ExcelSide : IDisposable
{
    private static readonly Lazy<Connection> market = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "RTD tests", VendorName = RtdTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = false };
        var connection = Core.Instance.Connections.CreateConnection(info);
        connection.Connect();
        Assert.True(connection.Connected);
        return connection;
    });

    private readonly SyncSocketStream<ProtobufPacketSeparator> client = new();
    private readonly BlockingCollection<RtdMessageBase> received = new();
    private readonly List<RtdMessageDataBase> pending = new();

    public static Connection Market => market.Value;
    public static RtdTestVendor Vendor => (RtdTestVendor)Market.Vendor;

    public ManualResetEventSlim HeartBeats { get; } = new();

    public ConcurrentDictionary<string, IRTDTableDataProvider> DataProviders { get; } = new();
    internal ExcelConnection Server { get; }

    public ExcelSide()
    {
        _ = Market;
        var listener = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
        listener.Bind(new IPEndPoint(IPAddress.Loopback, 0));
        listener.Listen(1);
        this.client.DataReceived += (_, e) =>
        {
            using var body = new MemoryStream(e.Data.Skip(4).ToArray());
            var message = Serializer.Deserialize<RtdMessageBase>(body);
            if (message is RtdMessageSocketHeartBeat)
                this.HeartBeats.Set();
            this.received.Add(message);
        };
        this.client.Connect(listener.LocalEndPoint);
        var accepted = listener.Accept();
        listener.Close();
        this.Server = new ExcelConnection(new SyncSocketStream<ProtobufPacketSeparator>(null) { Socket = accepted }, this.DataProviders);
    }

    public static string AddSymbol(double bid, double ask)
    {
        string id = "S" + Guid.NewGuid().ToString("N")[..8];
        Vendor.AddSymbol(id);
        Vendor.Push(new Quote(id, bid, 1, ask, 2, DateTime.UtcNow));
        WaitFor(() => Market.BusinessObjects.GetSymbol(id)?.Ask == ask);
        return id;
    }

    /// <summary>Waits (up to 60 s) until the core has taken in what the vendor pushed.</summary>
    public static void WaitFor(Func<bool> condition)
    {
        var deadline = DateTime.UtcNow.AddSeconds(60);
        while (!condition())
        {
            Assert.True(DateTime.UtcNow < deadline, "timed out");
            Thread.Sleep(10);
        }
    }

    public void Send(RtdMessageBase message)
    {
        using var body = new MemoryStream();
        Serializer.Serialize(body, message);
        this.client.SendData(ProtobufPacketSeparator.AddDataLengthToHeader(body.ToArray()));
    }

    public void Connect(int topicId, params string[] strings)
        => this.Send(new RtdMessageDataConnect { TopicId = topicId, Strings = strings.ToList() });

    /// <summary>The next update of the topic (others' messages stay for their turn); null after the wait.</summary>
    public RtdMessageDataBase Next(int topicId, int milliseconds = 5000)
    {
        var deadline = DateTime.UtcNow.AddMilliseconds(milliseconds);
        while (true)
        {
            lock (this.pending)
            {
                var found = this.pending.FirstOrDefault(m => m.TopicId == topicId);
                if (found != null)
                {
                    this.pending.Remove(found);
                    return found;
                }
            }
            var left = deadline - DateTime.UtcNow;
            if (left <= TimeSpan.Zero || !this.received.TryTake(out var message, left))
                return null;
            if (message is RtdMessageDataBase data)
                lock (this.pending)
                    this.pending.Add(data);
        }
    }

    public void Dispose()
    {
        this.Server.Dispose();
        this.client.Disconnect();
    }
}
