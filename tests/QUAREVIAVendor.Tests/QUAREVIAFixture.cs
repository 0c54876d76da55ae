using System.Collections.Concurrent;
using System.Globalization;
using System.Reflection;
using QUAREVIAServer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Vendor = QUAREVIAVendor.QUAREVIAVendor;

namespace QUAREVIAVendor.Tests;

public sealed class QUAREVIAFixture : IDisposable
{
    private const BindingFlags Private = BindingFlags.NonPublic | BindingFlags.Instance;

    public QUAREVIATestServer Server { get; } = new();

    public QUAREVIAFixture()
    {
        Core.Instance.Initialize();
        Vendor.WebSocketUrl = this.Server.WebSocketUrl;
        SymbolSearchFtpFileWrapper.UpdatesHostUrl = this.Server.HttpUrl;
    }

    /// <summary>
    /// A vendor logged on as its Connect logs on after the licence check: its WebSocket opened on the test server with
    /// the vendor's own handlers, the logon sent through its SendMessage and the base time taken from the result.
    /// </summary>
    public (Vendor vendor, ConcurrentQueue<Message> messages) LoggedOn()
    {
        var vendor = new Vendor();
        var messages = new ConcurrentQueue<Message>();
        vendor.NewMessage += (_, e) => messages.Enqueue(e.Message);

        // WebSocket4Net now and then never opens a loopback socket: a socket that has not opened in 10 s is replaced.
        WebSocket4Net.WebSocket socket = null;
        for (var attempt = 0; attempt < 3 && socket?.State != WebSocket4Net.WebSocketState.Open; attempt++)
        {
            socket?.Close();
            socket = new WebSocket4Net.WebSocket(Vendor.WebSocketUrl);
            socket.Open();
            SpinWait.SpinUntil(() => socket.State == WebSocket4Net.WebSocketState.Open, 60000);
        }
        Assert.Equal(WebSocket4Net.WebSocketState.Open, socket.State);
        socket.DataReceived += (EventHandler<WebSocket4Net.DataReceivedEventArgs>)Delegate.CreateDelegate(
            typeof(EventHandler<WebSocket4Net.DataReceivedEventArgs>), vendor, typeof(Vendor).GetMethod("WebSocketStream_DataReceived", Private));
        typeof(Vendor).GetField("webSocketStream", Private).SetValue(vendor, socket);

        var logon = new WebAPI2.ClientMsg
        {
            Logon = new UserSession2.Logon { UserName = QUAREVIATestServer.User, Password = QUAREVIATestServer.Password, ClientVersion = "1.0" }
        };
        typeof(Vendor).GetMethod("SendMessage", Private).Invoke(vendor, new object[] { logon });
        var result = typeof(Vendor).GetField("lastLogonResult", Private);
        Assert.True(SpinWait.SpinUntil(() => result.GetValue(vendor) != null, 30000));
        var logonResult = (UserSession2.LogonResult)result.GetValue(vendor);
        Assert.Equal(0u, logonResult.result_code);
        typeof(Vendor).GetField("baseTime", Private).SetValue(vendor,
            DateTimeOffset.ParseExact(logonResult.BaseTime, "yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture).DateTime);
        return (vendor, messages);
    }

    /// <summary>The vendor's symbol-file wrapper, loaded from the test server's files of the given exchanges.</summary>
    public static void LoadSymbolFiles(Vendor vendor, params string[] exchanges)
    {
        var wrapper = (SymbolSearchFtpFileWrapper)typeof(Vendor).GetField("symbolSearchFileWrapper", Private).GetValue(vendor);
        wrapper.Connect(exchanges, "test-" + Guid.NewGuid().ToString("N"), null, CancellationToken.None);
    }

    /// <summary>A core object (Symbol, Account) made from its vendor message, as a connection makes it.</summary>
    public static T CoreObject<T>(object message) =>
        (T)Activator.CreateInstance(typeof(T), Private, null, new[] { message, null }, null);

    public void Dispose() => this.Server.Dispose();
}
