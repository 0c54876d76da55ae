using System.Reflection;

namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>Setting names vendors use for the login and password of their connections.</summary>
    public const string LOGIN_PARAMETER_USER = "User";
    public const string LOGIN_PARAMETER_PASSWORD = "Password";

    /// <summary>Whether symbols beyond the fixed list (GetSymbols) can be looked up one by one (GetNonFixedSymbol).</summary>
    public virtual bool AllowNonFixedList => false;

    public virtual IList<MessageAsset> GetAssets(CancellationToken token) => new List<MessageAsset>();

    public virtual IList<MessageRule> GetRules(CancellationToken token) => new List<MessageRule>();

    public virtual IList<MessageExchange> GetExchanges(CancellationToken token) => new List<MessageExchange>();

    public virtual MessageSymbolTypes GetSymbolTypes(CancellationToken token) => new();

    public virtual IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => new List<OrderType>();

    public virtual IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters) => new List<MessageSymbolInfo>();

    public virtual MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters) => null;

    public virtual IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters) => new List<MessageOptionSerie>();

    public virtual IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters) => new List<MessageSymbolInfo>();

    public virtual IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters) => new List<MessageSymbolInfo>();

    public virtual HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken) => new();

    public virtual TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        => TradingOperationResult.CreateError(parameters.RequestId, NotSupportedText);

    public virtual TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        => TradingOperationResult.CreateError(parameters.RequestId, NotSupportedText);

    public virtual TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        => TradingOperationResult.CreateError(parameters.RequestId, NotSupportedText);

    public virtual TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        => TradingOperationResult.CreateError(parameters.RequestId, NotSupportedText);

    private const string NotSupportedText = "The connection does not support this trading operation";

    /// <summary>
    /// A connection a vendor offers by default: its name (id), the vendor that serves it, a description (or icon
    /// path), its group, whether the user may add custom connections of it, its state, settings and links.
    /// </summary>
    public static ConnectionInfo CreateDefaultConnectionInfo(Assembly type, string id, string name, string description,
        string groupName = null, bool allowCreateCustomConnections = false, ConnectionState state = ConnectionState.Disconnected,
        IList<SettingItem> settings = null, IList<ConnectionInfoLink> links = null, string docsUrl = null,
        bool autoConnect = false)
        => new()
        {
            Name = id,
            ConnectionId = id,
            VendorName = name,
            Description = description,
            Group = groupName ?? name,
            AllowCreateCustomConnections = allowCreateCustomConnections,
            InitialState = state,
            Settings = settings,
            Links = links ?? new List<ConnectionInfoLink>(),
            DocsUrl = docsUrl,
            VendorAssembly = type,
            AutoConnect = autoConnect
        };

    /// <summary>
    /// Refuses (throws) unless the user's licence holds a package that includes multi-asset vendors. The licence
    /// server is asked through Core.Instance.Licences.
    /// </summary>
    protected void CheckLicenceMultiAssetVendor()
    {
        var licences = Core.Instance.Licences;
        if ((licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE") ?? licences.GetLicenceRuleItem("ALLINONE_PACKAGE")) == null)
            throw new InvalidOperationException("Your licence does not allow this connection: the multi-asset package is required");
    }
}
