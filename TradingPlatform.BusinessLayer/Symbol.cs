using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public delegate void QuoteHandler(Symbol symbol, Quote quote);
public delegate void LastHandler(Symbol symbol, Last last);
public delegate void MarkHandler(Symbol symbol, Mark mark);
public delegate void Level2Handler(Symbol symbol, Level2Quote level2, DOMQuote dom);

/// <summary>
/// An instrument of a connection. Subscribing to its events subscribes the vendor's stream (the first listener of a
/// stream subscribes, the last one to leave unsubscribes); the vendor's quotes then raise them.
/// </summary>
public partial class Symbol
{
    private readonly object subscriptionLocker = new();
    private readonly Dictionary<SubscribeQuoteType, int> subscriptions = new();

    public string Id { get; internal set; }
    public string Name { get; internal set; }
    public string Description { get; internal set; }
    public SymbolType SymbolType { get; internal set; }
    public string ConnectionId { get; internal set; }
    public Connection Connection { get; internal set; }
    public Asset Product { get; internal set; }
    public Asset QuotingCurrency { get; internal set; }
    public double LotSize { get; internal set; } = 1;
    public double MinLot { get; internal set; } = 1;
    public double MaxLot { get; internal set; } = double.MaxValue;
    public double LotStep { get; internal set; } = 1;
    public HistoryType HistoryType { get; internal set; }

    public double Bid { get; private set; } = double.NaN;
    public double Ask { get; private set; } = double.NaN;
    public double BidSize { get; private set; } = double.NaN;
    public double AskSize { get; private set; } = double.NaN;
    public double Last { get; private set; } = double.NaN;
    public double LastSize { get; private set; } = double.NaN;
    public double Mark { get; private set; } = double.NaN;
    public DateTime LastQuoteTime { get; private set; }

    private QuoteHandler newQuote;
    private LastHandler newLast;
    private MarkHandler newMark;
    private Level2Handler newLevel2;

    public event QuoteHandler NewQuote
    {
        add { lock (this.subscriptionLocker) this.newQuote += value; this.Subscribe(SubscribeQuoteType.Quote); }
        remove { lock (this.subscriptionLocker) this.newQuote -= value; this.Unsubscribe(SubscribeQuoteType.Quote); }
    }

    public event LastHandler NewLast
    {
        add { lock (this.subscriptionLocker) this.newLast += value; this.Subscribe(SubscribeQuoteType.Last); }
        remove { lock (this.subscriptionLocker) this.newLast -= value; this.Unsubscribe(SubscribeQuoteType.Last); }
    }

    public event MarkHandler NewMark
    {
        add { lock (this.subscriptionLocker) this.newMark += value; this.Subscribe(SubscribeQuoteType.Mark); }
        remove { lock (this.subscriptionLocker) this.newMark -= value; this.Unsubscribe(SubscribeQuoteType.Mark); }
    }

    public event Level2Handler NewLevel2
    {
        add { lock (this.subscriptionLocker) this.newLevel2 += value; this.Subscribe(SubscribeQuoteType.Level2); }
        remove { lock (this.subscriptionLocker) this.newLevel2 -= value; this.Unsubscribe(SubscribeQuoteType.Level2); }
    }

    internal Symbol(MessageSymbol message, Connection connection)
    {
        this.Connection = connection;
        this.ConnectionId = connection?.Id;
        this.Update(message);
    }

    internal void Update(MessageSymbol message)
    {
        this.Id = message.Id;
        this.Name = message.Name ?? message.Id;
        this.Description = message.Description;
        this.SymbolType = message.SymbolType;
        this.LotSize = message.LotSize;
        this.QuotingType = message.QuotingType;
        this.MinLot = message.MinLot;
        this.MaxLot = message.MaxLot;
        this.LotStep = message.LotStep;
        this.HistoryType = message.HistoryType;
        this.UpdateOptionDetails(message);
        this.UpdateDetails(message);
        this.UpdateLookupDetails(message);
        this.TickSize = message.TickSize;
        this.VariableTickList = message.VariableTickList;
        this.HistoryMetadata = message.HistoryMetadata;
        this.UpdateExchange(message);
        this.DeltaCalculationType = message.DeltaCalculationType;
        this.VolumeType = message.VolumeType;
        this.AllowCalculateRealtimeTrades = message.AllowCalculateRealtimeTrades;
        this.AllowCalculateRealtimeTicks = message.AllowCalculateRealtimeTicks;
        if (message.SymbolAdditionalInfo != null)
            this.AdditionalInfo = new AdditionalInfoCollection(message.SymbolAdditionalInfo.ToArray());
        if (message.ProductAssetId != null)
            this.Product = this.Connection?.BusinessObjects.GetOrCreateAsset(message.ProductAssetId) ?? new Asset(message.ProductAssetId);
        if (message.QuotingCurrencyAssetID != null)
            this.QuotingCurrency = this.Connection?.BusinessObjects.GetOrCreateAsset(message.QuotingCurrencyAssetID) ?? new Asset(message.QuotingCurrencyAssetID);
    }

    /// <summary>Money value of a move of the price by that many points for a quantity of lots.</summary>
    public double CalculateAmount(double points, double quantity) => points * quantity * this.LotSize;

    /// <summary>History of this symbol from its connection's vendor (built from the vendor's where it doesn't serve the kind).</summary>
    public HistoricalData GetHistory(HistoryRequestParameters parameters)
    {
        parameters.Symbol ??= this;
        parameters.SymbolId ??= this.Id;
        try
        {
            return new HistoricalData(this, parameters, this.LoadBuiltHistory(parameters) ?? this.Connection?.LoadHistory(parameters) ?? new List<IHistoryItem>());
        }
        finally
        {
            if (parameters.ProgressInfo != null)
                parameters.ProgressInfo.Percentage = 100;
        }
    }

    internal void OnMessageQuote(MessageQuote quote)
    {
        switch (quote)
        {
            case Quote q:
                this.Bid = q.Bid;
                this.Ask = q.Ask;
                this.BidSize = q.BidSize;
                this.AskSize = q.AskSize;
                this.LastQuoteTime = q.Time;
                this.newQuote?.Invoke(this, q);
                break;
            case Last l:
                this.Last = l.Price;
                this.LastSize = l.Size;
                this.LastQuoteTime = l.Time;
                this.newLast?.Invoke(this, l);
                break;
            case Mark m:
                this.Mark = m.Price;
                this.newMark?.Invoke(this, m);
                break;
            case DOMQuote dom:
                this.DepthOfMarket.Update(dom);
                this.newLevel2?.Invoke(this, null, dom);
                break;
            case Level2Quote level2:
                this.newLevel2?.Invoke(this, level2, null);
                break;
            case DayBar dayBar:
                this.OnDayBar(dayBar);
                break;
        }
    }

    private void Subscribe(SubscribeQuoteType type)
    {
        lock (this.subscriptionLocker)
        {
            this.subscriptions.TryGetValue(type, out int count);
            this.subscriptions[type] = count + 1;
            if (count > 0)
                return;
        }
        this.Connection?.SubscribeSymbol(this, type);
    }

    private void Unsubscribe(SubscribeQuoteType type)
    {
        lock (this.subscriptionLocker)
        {
            if (!this.subscriptions.TryGetValue(type, out int count) || count == 0)
                return;
            this.subscriptions[type] = count - 1;
            if (count > 1)
                return;
        }
        this.Connection?.UnSubscribeSymbol(this, type);
    }

    public override string ToString() => this.Name;
}
