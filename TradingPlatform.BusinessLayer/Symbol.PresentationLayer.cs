namespace TradingPlatform.BusinessLayer;

public partial class Symbol : BusinessObject, IAdditionalInfoEntity
{
    private AdditionalInfoCollection additionalInfo;

    protected override string GetConnectionId() => this.ConnectionId;

    /// <summary>The symbol's extra facts from its vendor (empty where it sent none).</summary>
    public AdditionalInfoCollection AdditionalInfo
    {
        get => this.additionalInfo ??= new AdditionalInfoCollection();
        internal set => this.additionalInfo = value;
    }

    /// <summary>Raised when the symbol's quotes or details change.</summary>
    public event Action<Symbol> Updated;

    internal void OnUpdated() => this.Updated?.Invoke(this);

    public string ExchangeId { get; internal set; }
    public Exchange Exchange { get; internal set; }
    public string UnderlierId { get; internal set; }
    public Symbol Underlier { get; internal set; }
    public string Root { get; internal set; }
    public DateTime ExpirationDate { get; internal set; }
    public double StrikePrice { get; internal set; } = double.NaN;
    public FutureContractType FutureContractType { get; internal set; }
    public double PrevSettlement { get; internal set; } = double.NaN;
    public double MarkSize { get; internal set; } = double.NaN;
    public double AverageTradedPrice { get; internal set; } = double.NaN;
    public double FundingRate { get; internal set; } = double.NaN;
    public double QuoteAssetVolume { get; internal set; } = double.NaN;

    /// <summary>The time of the last trade seen.</summary>
    public DateTime LastDateTime => this.LastQuoteTime;

    /// <summary>The change of the last price against the previous close, in percent.</summary>
    public double ChangePercentage => double.IsNaN(this.Last) || double.IsNaN(this.PrevClose) || this.PrevClose == 0
        ? double.NaN
        : (this.Last - this.PrevClose) / this.PrevClose * 100;

    /// <summary>What finds this symbol again (in another session, after a reconnection): its connection and id.</summary>
    public BusinessObjectInfo CreateInfo() => new() { ConnectionId = this.ConnectionId, Id = this.Id };

    /// <summary>The first account of the symbol's connection (the one orders on it go to unless another is chosen).</summary>
    public Account GetDefaultAccount(Account preferred = null)
        => preferred != null && preferred.ConnectionId == this.ConnectionId ? preferred : this.Connection?.BusinessObjects.Accounts.FirstOrDefault();

    public ConnectionDependency GetConnectionStateDependency() => this.ConnectionId == null
        ? ConnectionDependency.NoDependency
        : new ConnectionDependency { Behavior = ConnectionDependencyBehavior.NonNull, DependentConnectionsIds = new[] { this.ConnectionId } };
}
