namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The program's core: one instance that loads the parts of the program's folder and holds the registries,
/// connections and trading objects. Other members live in the Core.*.cs files beside this one.
/// </summary>
public sealed partial class Core
{
    private static readonly Lazy<Core> instance = new(() => new Core(), LazyThreadSafetyMode.ExecutionAndPublication);

    public static Core Instance => instance.Value;

    private readonly object initializeLocker = new();

    public LoggersManager Loggers { get; }
    public TimeUtils TimeUtils { get; }
    public ConnectionsManager Connections { get; }
    public StrategiesManager Strategies { get; }

    public bool IsInitialized { get; private set; }

    private Core()
    {
        this.Loggers = new LoggersManager();
        this.TimeUtils = new TimeUtils();
        this.Connections = new ConnectionsManager();
        this.Strategies = new StrategiesManager();
    }

    /// <summary>
    /// Loads the part assemblies of the program's folder and fills the registries from them. Later calls do nothing.
    /// </summary>
    public void Initialize()
    {
        lock (this.initializeLocker)
        {
            if (this.IsInitialized)
                return;

            PartsLoader.LoadParts();
            this.Connections.Initialize();
            this.Strategies.Initialize();
            this.Indicators.Initialize();
            this.OrderPlacingStrategies.Initialize();
            this.IsInitialized = true;
        }
    }

    /// <summary>Symbols of every connected connection.</summary>
    public Symbol[] Symbols => this.Connections.Connected.SelectMany(c => c.BusinessObjects.Symbols).ToArray();

    /// <summary>Accounts of every connected connection.</summary>
    public Account[] Accounts => this.Connections.Connected.SelectMany(c => c.BusinessObjects.Accounts).ToArray();

    /// <summary>An account appeared on a connection.</summary>
    public event Action<Account> AccountAdded;

    internal void OnAccountAdded(Account account) => this.AccountAdded?.Invoke(account);

    /// <summary>
    /// Profit and loss of a position or a hypothetical trade: the vendor of the symbol's connection computes it where it
    /// can, else it is the price difference times quantity, tick cost and lot size, in the symbol's quoting currency.
    /// </summary>
    public PnL CalculatePnL(PnLRequestParameters parameters)
    {
        if (parameters?.Symbol == null)
            return null;

        var vendorResult = parameters.Symbol.Connection?.Vendor?.CalculatePnL(parameters);
        if (vendorResult != null)
            return vendorResult;

        double direction = parameters.Side == Side.Buy ? 1 : -1;
        double points = (parameters.ClosePrice - parameters.OpenPrice) * direction;
        double value = parameters.Symbol.CalculateAmount(points, parameters.Quantity);
        return new PnL
        {
            GrossPnL = new PnLItem { AssetID = parameters.Symbol.QuotingCurrency?.Id, Value = value },
            NetPnL = new PnLItem { AssetID = parameters.Symbol.QuotingCurrency?.Id, Value = value }
        };
    }

    /// <summary>User trades of one connection (all connections when the id is null) in the requested period.</summary>
    public IList<Trade> GetTrades(TradesHistoryRequestParameters parameters, string connectionId = null)
    {
        var result = new List<Trade>();
        foreach (var connection in this.Connections.Connected.Where(c => connectionId == null || c.Id == connectionId))
        {
            parameters.CancellationToken.ThrowIfCancellationRequested();
            result.AddRange(connection.GetTrades(parameters));
        }
        return result;
    }
}
