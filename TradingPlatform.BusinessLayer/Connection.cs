using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A live connection: it creates its vendor, connects it with the connection's settings, loads what the vendor offers
/// and turns the vendor's messages into its business objects.
/// </summary>
public partial class Connection
{
    private readonly object stateLocker = new();
    private Action<Message> messageListeners;
    private MessageProcessor messageProcessor;
    private CancellationTokenSource connectCancellation;

    public ConnectionInfo Info { get; }
    public string Id => this.Info.Id;
    public string Name => this.Info.Name;
    public string VendorName => this.Info.VendorName;
    public Vendor Vendor { get; private set; }
    public ConnectionState State { get; private set; } = ConnectionState.Disconnected;
    public bool Connected => this.State == ConnectionState.Connected;
    public ConnectionType Type { get; set; }
    public ConnectionResult LastConnectionResult { get; private set; }
    public BusinessObjects BusinessObjects { get; }

    public IList<SettingItem> Settings
    {
        get => this.Info.Settings;
        set => this.Info.Settings = value;
    }

    public event EventHandler<ConnectionStateChangedEventArgs> StateChanged;
    public event EventHandler<ConnectionConnectingProgressChangedEventArgs> ConnectingProgressChanged;

    internal Connection(ConnectionInfo info)
    {
        this.Info = info;
        this.BusinessObjects = new BusinessObjects(this);
    }

    /// <summary>Connects the vendor and loads its accounts, symbols, orders and positions; returns how it ended.</summary>
    public ConnectionResult Connect()
    {
        lock (this.stateLocker)
        {
            if (this.State == ConnectionState.Connected || this.State == ConnectionState.Connecting)
                return this.LastConnectionResult;
            this.connectCancellation = new CancellationTokenSource();
        }

        var token = this.connectCancellation.Token;
        this.ChangeState(ConnectionState.Connecting);
        try
        {
            this.Vendor ??= Core.Instance.Connections.CreateVendor(this.VendorName);
            if (this.Vendor == null)
                return this.Fail(ConnectionResult.CreateFail($"Vendor '{this.VendorName}' is not found"));

            this.messageProcessor = new MessageProcessor(this.ProcessMessage);
            if (!this.Info.SyncMsgProcessing)
                this.messageProcessor.Start();
            this.Vendor.NewMessage += this.OnVendorMessage;

            this.ReportProgress(10);
            OAuthSignIn.Run(this.Settings, token);
            var result = this.Vendor.Connect(new ConnectRequestParameters { ConnectionSettings = this.Settings, CancellationToken = token, ConnectionId = this.Id });
            if (result == null || !result.Success)
                return this.Fail(result ?? ConnectionResult.CreateFail());

            this.LoadReferenceData(token);
            this.ReportProgress(40);
            foreach (var account in this.Vendor.GetAccounts(token) ?? new List<MessageAccount>())
                this.ProcessMessage(account);
            foreach (var balances in this.Vendor.GetCryptoAssetBalances(token) ?? new List<MessageCryptoAssetBalances>())
                this.ProcessMessage(balances);
            this.ReportProgress(60);
            foreach (var symbol in this.Vendor.GetSymbols(token) ?? new List<MessageSymbol>())
                this.ProcessMessage(symbol);
            this.ReportProgress(80);
            foreach (var order in this.Vendor.GetPendingOrders(token) ?? new List<MessageOpenOrder>())
                this.ProcessMessage(order);
            foreach (var position in this.Vendor.GetPositions(token) ?? new List<MessageOpenPosition>())
                this.ProcessMessage(position);

            this.LastConnectionResult = result;
            this.ChangeState(ConnectionState.Connected);
            this.Vendor.OnConnected(token);
            this.ReportProgress(100);
            return result;
        }
        catch (OperationCanceledException)
        {
            return this.Fail(ConnectionResult.CreateCancelled());
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, $"Connection '{this.Name}' failed", LoggingLevel.Error, this.Name);
            return this.Fail(ConnectionResult.CreateFail(ex.Message));
        }
    }

    public void Disconnect()
    {
        lock (this.stateLocker)
        {
            if (this.State == ConnectionState.Disconnected)
                return;
            this.connectCancellation?.Cancel();
        }

        this.ChangeState(ConnectionState.Disconnecting);
        try
        {
            this.Vendor?.Disconnect();
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, this.Name);
        }
        finally
        {
            if (this.Vendor != null)
                this.Vendor.NewMessage -= this.OnVendorMessage;
            this.messageProcessor?.Stop();
            this.ChangeState(ConnectionState.Disconnected);
        }
    }

    public PingResult Ping() => this.Connected ? this.Vendor.Ping() : PingResult.Disconnected();

    public void SendCustomRequest(RequestParameters parameters) => this.Vendor?.SendCustomRequest(parameters);

    public IList<OrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        => (this.Vendor?.GetOrdersHistory(parameters) ?? new List<MessageOrderHistory>()).Select(m => new OrderHistory(m, this)).ToList();

    public IList<Trade> GetTrades(TradesHistoryRequestParameters parameters)
        => (this.Vendor?.GetTrades(parameters) ?? new List<MessageTrade>()).Select(m => new Trade(m, this)).ToList();

    /// <summary>The vendor's history for the request; a request without an end (ToTime default) goes to the vendor with
    /// now as its end, and the caller's request keeps its open end.</summary>
    internal IList<IHistoryItem> LoadHistory(HistoryRequestParameters parameters)
    {
        var toTime = parameters.ToTime;
        if (toTime == default)
            parameters.ToTime = Core.Instance.TimeUtils.DateTimeUtcNow;
        try
        {
            return this.Vendor?.LoadHistory(parameters);
        }
        finally
        {
            parameters.ToTime = toTime;
        }
    }

    internal void SubscribeSymbol(Symbol symbol, SubscribeQuoteType type)
        => this.Vendor?.SubscribeSymbol(new SubscribeQuotesParameters { SymbolId = symbol.Id, SubscribeType = type });

    internal void UnSubscribeSymbol(Symbol symbol, SubscribeQuoteType type)
        => this.Vendor?.UnSubscribeSymbol(new SubscribeQuotesParameters { SymbolId = symbol.Id, SubscribeType = type });

    /// <summary>Adds a listener that sees every message this connection processes (the backtest console forwards them).</summary>
    private void SubscribeOnMessage(Action<Message> listener) => this.messageListeners += listener;

    private void OnVendorMessage(Message message)
    {
        if (this.Info.SyncMsgProcessing)
            this.ProcessMessage(message);
        else
            this.messageProcessor.Push(message);
    }

    private void ProcessMessage(Message message)
    {
        try
        {
            switch (message)
            {
                case MessageSymbol symbol:
                    this.BusinessObjects.AddOrUpdate(symbol);
                    break;
                case MessageAccount account:
                    this.BusinessObjects.AddOrUpdate(account);
                    break;
                case MessageCryptoAssetBalances cryptoBalances:
                    this.BusinessObjects.AddOrUpdate(cryptoBalances);
                    break;
                case MessageQuote quote:
                    this.BusinessObjects.GetSymbol(quote.SymbolId)?.OnMessageQuote(quote);
                    break;
                case MessageOrderHistory orderHistory:
                    Core.Instance.OnOrdersHistoryAdded(new OrderHistory(orderHistory, this));
                    break;
                case MessageRule rule:
                    this.OnMessageRule(rule);
                    break;
                case MessageOpenOrder order:
                    this.OnMessageOpenOrder(order);
                    break;
                case MessageCloseOrder closeOrder:
                    this.OnMessageCloseOrder(closeOrder);
                    break;
                case MessageOpenPosition position:
                    this.OnMessageOpenPosition(position);
                    break;
                case MessageClosePosition closePosition:
                    this.OnMessageClosePosition(closePosition);
                    break;
                case MessageTrade trade:
                    this.OnMessageTrade(trade);
                    break;
                case MessageNewsHeadline news:
                    this.OnMessageNews(news);
                    break;
                case MessageDealTicket dealTicket:
                    Core.Instance.PushDealTicket(new DealTicket { Header = dealTicket.Header, Description = dealTicket.Text, Type = dealTicket.DealTicketType, DateTime = dealTicket.Time == default ? DateTime.UtcNow : dealTicket.Time, ConnectionId = this.Id });
                    break;
                case MessageTradingSignal tradingSignal:
                    Core.Instance.OnMessageTradingSignal(this, tradingSignal);
                    break;
            }

            this.messageListeners?.Invoke(message);
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, this.Name);
        }
    }

    private ConnectionResult Fail(ConnectionResult result)
    {
        this.LastConnectionResult = result;
        if (this.Vendor != null)
        {
            // a refused connect ends the vendor's own connect too, as a disconnect does
            try
            {
                this.Vendor.Disconnect();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, this.Name);
            }
            this.Vendor.NewMessage -= this.OnVendorMessage;
        }
        this.messageProcessor?.Stop();
        this.ChangeState(ConnectionState.Failed);
        this.ChangeState(ConnectionState.Disconnected);
        return result;
    }

    private void ReportProgress(int progress)
    {
        this.lastProgress = progress;
        this.ConnectingProgressChanged?.Invoke(this, new ConnectionConnectingProgressChangedEventArgs(this, progress));
    }

    private void ChangeState(ConnectionState newState)
    {
        ConnectionState oldState;
        lock (this.stateLocker)
        {
            oldState = this.State;
            if (oldState == newState)
                return;
            this.State = newState;
            if (newState == ConnectionState.Connected)
                this.connectedAt = DateTime.UtcNow;
        }

        var args = new ConnectionStateChangedEventArgs(this, oldState, newState, this.LastConnectionResult);
        this.StateChanged?.Invoke(this, args);
        Core.Instance.Connections.OnConnectionStateChanged(this, args);
    }

    public override string ToString() => this.Name;

    /// <summary>The queue that processes a connection's messages in order on its own thread.</summary>
    private sealed class MessageProcessor : BufferedProcessor<Message>
    {
        private readonly Action<Message> process;

        public MessageProcessor(Action<Message> process)
        {
            this.process = process;
        }

        protected override void Process(Message message) => this.process(message);
    }
}
