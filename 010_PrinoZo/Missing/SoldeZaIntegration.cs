using PrinoZo.Misc;
using SoldeZa.API;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace PrinoZo;

/// <summary>
/// The base of the vendor's inner vendors (the facade names it 넌.넌낢; the class is not in the repository): the
/// client of the chosen server, the connection state, and a timer that calls OnTimer while connected. Its messages
/// reach the facade through the handler given to 낿.
/// </summary>
internal abstract class SoldeZaIntegration : Vendor
{
    /// <summary>How often OnTimer refreshes the market data.</summary>
    private static readonly TimeSpan TimerPeriod = TimeSpan.FromSeconds(1);

    // The vendor's texts (messages, rule and aggregation names) are not in the repository: markers of their names.
    protected const string NoQuotesFound = "{NoQuotesFound}";
    protected const string VendorConnectedSuccessfully = "{VendorConnectedSuccessfully}";
    protected const string HandleZeroVolumeCandles = "{HandleZeroVolumeCandles}";
    protected const string Candles = "{Candles}";
    protected const string Ticks = "{Ticks}";

    /// <summary>The exchange's name.</summary>
    protected const string PrinoZoName = PrinoZo.VENDOR_NAME;

    private Timer timer;

    protected SoldeZaIntegration(SoldeZaConfig config)
    {
        Config = config;
        HttpClient = new SoldeZaClient(config);
    }

    protected SoldeZaConfig Config { get; }

    protected SoldeZaClient HttpClient { get; }

    /// <summary>Cancelled on Disconnect: every background request of the connection stops with it.</summary>
    protected CancellationTokenSource GlobalCancellation { get; private set; } = new();

    protected bool IsConnected { get; set; }

    /// <summary>How long the last market-data request took.</summary>
    protected TimeSpan IncomingPingLatency { get; set; }

    /// <summary>Sends this vendor's messages to the handler (the facade's PushMessage).</summary>
    internal void 낿(Action<Message> handler) => NewMessage += (_, e) => handler(e.Message);

    protected void SendMessage(Message message) => PushMessage(message);

    protected T GetResultWithoutExceptionHandle<T>(Task<T> task, out SoldeZaHttpResponseError error) => task.CertifyData(out error);

    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        if (GlobalCancellation.IsCancellationRequested)
            GlobalCancellation = new CancellationTokenSource();
        IsConnected = true;
        return ConnectionResult.CreateSuccess();
    }

    public override void OnConnected(CancellationToken token)
    {
        timer?.Dispose();
        timer = new Timer(OnTimer, null, TimerPeriod, TimerPeriod);
    }

    protected virtual void OnTimer(object? state)
    {
    }

    public override PingResult Ping() => IsConnected
        ? new PingResult { State = PingEnum.Connected, RoundTripTime = IncomingPingLatency, PingTime = IncomingPingLatency }
        : PingResult.Disconnected();

    public override void Disconnect()
    {
        timer?.Dispose();
        timer = null;
        GlobalCancellation.Cancel();
        IsConnected = false;
    }
}
