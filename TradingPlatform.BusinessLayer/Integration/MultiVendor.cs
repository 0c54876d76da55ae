namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// A vendor made of sub-vendors, one per role (symbols, quotes, history, volume analysis, trading). The connection
/// drives it as one vendor: each call goes to the sub-vendor registered for its role, and every message a sub-vendor
/// pushes is passed on as this vendor's own (reports, margin, trades metadata, multi-orders and custom requests go to the trading one). Connect, OnConnected and Disconnect reach every registered sub-vendor.
/// </summary>
public abstract class MultiVendor : Vendor
{
    private readonly List<Vendor> allVendors = new();

    private ISymbolVendor symbolVendor;
    private IQuoteVendor quoteVendor;
    private IHistoryVendor historyVendor;
    private IVolumeAnalysisVendor volumeAnalysisVendor;
    private ITradingVendor tradingVendor;

    /// <summary>The registered sub-vendors, each once, in the order they were first registered.</summary>
    protected IEnumerable<Vendor> AllVendors => this.allVendors.ToArray();

    protected void RegisterSymbolVendor(ISymbolVendor vendor) => this.symbolVendor = this.Register(vendor);

    protected void RegisterQuoteVendor(IQuoteVendor vendor) => this.quoteVendor = this.Register(vendor);

    protected void RegisterHistoryVendor(IHistoryVendor vendor) => this.historyVendor = this.Register(vendor);

    protected void RegisterVolumeAnalysisVendor(IVolumeAnalysisVendor vendor) => this.volumeAnalysisVendor = this.Register(vendor);

    protected void RegisterTradingVendor(ITradingVendor vendor) => this.tradingVendor = this.Register(vendor);

    /// <summary>The global id of a symbol a sub-vendor (with key vendorKey) knows under localId.</summary>
    protected virtual string CreateGlobalId(string vendorKey, string localId) => localId;

    /// <summary>The key of the sub-vendor that owns a global symbol id.</summary>
    protected virtual string GetSymbolVendorKey(string globalSymbolId) => globalSymbolId;

    private T Register<T>(T vendor)
    {
        if (vendor is Vendor v && !this.allVendors.Contains(v))
        {
            this.allVendors.Add(v);
            v.NewMessage += this.OnSubVendorMessage;
        }

        return vendor;
    }

    private void OnSubVendorMessage(object sender, VendorEventArgs e) => this.PushMessage(e.Message);

    /// <summary>Connects every sub-vendor in turn; the first that fails ends the connect with its result.</summary>
    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        foreach (var vendor in this.allVendors)
        {
            var result = vendor.Connect(connectRequestParameters);
            if (result == null || !result.Success)
                return result ?? ConnectionResult.CreateFail();
        }

        return ConnectionResult.CreateSuccess();
    }

    public override void OnConnected(CancellationToken token)
    {
        foreach (var vendor in this.allVendors)
            vendor.OnConnected(token);
    }

    /// <summary>Disconnects every sub-vendor and forgets them all, so a next Connect registers them anew.</summary>
    public override void Disconnect()
    {
        foreach (var vendor in this.allVendors)
        {
            vendor.NewMessage -= this.OnSubVendorMessage;
            vendor.Disconnect();
        }

        this.allVendors.Clear();
        this.symbolVendor = null;
        this.quoteVendor = null;
        this.historyVendor = null;
        this.volumeAnalysisVendor = null;
        this.tradingVendor = null;
    }

    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => this.symbolVendor?.GetSymbols(token) ?? base.GetSymbols(token);

    public override IList<MessageAsset> GetAssets(CancellationToken token) => this.symbolVendor?.GetAssets(token) ?? base.GetAssets(token);

    public override IList<MessageExchange> GetExchanges(CancellationToken token) => this.symbolVendor?.GetExchanges(token) ?? base.GetExchanges(token);

    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => this.symbolVendor?.GetSymbolTypes(token) ?? base.GetSymbolTypes(token);

    public override IList<MessageRule> GetRules(CancellationToken token) => this.symbolVendor?.GetRules(token) ?? base.GetRules(token);

    public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => this.quoteVendor?.SubscribeSymbol(parameters);

    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => this.quoteVendor?.UnSubscribeSymbol(parameters);

    public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken) => this.historyVendor?.GetHistoryMetadata(cancelationToken) ?? base.GetHistoryMetadata(cancelationToken);

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => this.historyVendor?.LoadHistory(requestParameters) ?? base.LoadHistory(requestParameters);

    public override VolumeAnalysisMetadata GetVolumeAnalysisMetadata() => this.volumeAnalysisVendor?.GetVolumeAnalysisMetadata() ?? base.GetVolumeAnalysisMetadata();

    public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters) =>
        this.volumeAnalysisVendor != null ? this.volumeAnalysisVendor.LoadVolumeAnalysis(requestParameters) : base.LoadVolumeAnalysis(requestParameters);

    public override IList<MessageAccount> GetAccounts(CancellationToken token) => this.tradingVendor?.GetAccounts(token) ?? base.GetAccounts(token);

    public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => this.tradingVendor?.GetCryptoAssetBalances(token) ?? base.GetCryptoAssetBalances(token);

    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => this.tradingVendor?.GetPendingOrders(token) ?? base.GetPendingOrders(token);

    public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => this.tradingVendor?.GetPositions(token) ?? base.GetPositions(token);

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => this.tradingVendor?.GetAllowedOrderTypes(token) ?? base.GetAllowedOrderTypes(token);

    public override PnL CalculatePnL(PnLRequestParameters parameters) => (this.tradingVendor as Vendor)?.CalculatePnL(parameters) ?? base.CalculatePnL(parameters);

    public override IList<MessageAccountOperation> GetAccountOperations(CancellationToken token) => (this.tradingVendor as Vendor)?.GetAccountOperations(token) ?? base.GetAccountOperations(token);

    protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) => (this.tradingVendor as IBalanceCalculatorFactory)?.CreateBalanceCalculator(symbol, account);

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => this.tradingVendor != null ? this.tradingVendor.PlaceOrder(parameters) : base.PlaceOrder(parameters);

    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters) => this.tradingVendor != null ? this.tradingVendor.ModifyOrder(parameters) : base.ModifyOrder(parameters);

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => this.tradingVendor != null ? this.tradingVendor.CancelOrder(parameters) : base.CancelOrder(parameters);

    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) => this.tradingVendor != null ? this.tradingVendor.ClosePosition(parameters) : base.ClosePosition(parameters);

    public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) => this.tradingVendor?.GetOrdersHistory(parameters) ?? base.GetOrdersHistory(parameters);

    public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => this.tradingVendor?.GetTrades(parameters) ?? base.GetTrades(parameters);

    public override TradesHistoryMetadata GetTradesMetadata() => (this.tradingVendor as Vendor)?.GetTradesMetadata() ?? base.GetTradesMetadata();

    public override IList<MessageReportType> GetReportsMetaData(CancellationToken token) => (this.tradingVendor as Vendor)?.GetReportsMetaData(token) ?? base.GetReportsMetaData(token);

    public override Report GenerateReport(ReportRequestParameters reportRequestParameters) => (this.tradingVendor as Vendor)?.GenerateReport(reportRequestParameters) ?? base.GenerateReport(reportRequestParameters);

    public override MarginInfo GetMarginInfo(OrderRequestParameters orderRequestParameters) => (this.tradingVendor as Vendor)?.GetMarginInfo(orderRequestParameters) ?? base.GetMarginInfo(orderRequestParameters);

    public override TradingOperationResult PlaceMultiOrder(PlaceMultiOrderOrderRequestParameters parameters) => this.tradingVendor is Vendor vendor ? vendor.PlaceMultiOrder(parameters) : base.PlaceMultiOrder(parameters);

    public override void SendCustomRequest(RequestParameters parameters)
    {
        if (this.tradingVendor is Vendor vendor)
            vendor.SendCustomRequest(parameters);
    }
}
