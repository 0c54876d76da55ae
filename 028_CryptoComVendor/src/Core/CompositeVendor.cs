/*
 * Combines several inner vendors behind one vendor. Symbol types, symbols, assets and history
 * metadata are gathered from every connected inner vendor. History loading and quote subscriptions
 * are routed to the first vendor that owns the symbol id. Messages from inner vendors are
 * re-published through the composite's own PushMessage. Aggregation and routing only see vendors
 * in connectedVendors, which Connect fills and Disconnect empties, so Connect must run first.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Core;

class CompositeVendor : Vendor
{
    /// <summary>
    /// Vendors in the order Connect added them; this order decides which vendor wins a symbol
    /// lookup in TryGetVendor.
    /// </summary>
    protected List<InnerVendor> connectedVendors;
    private readonly InnerVendor[] allVendors;
    
    public CompositeVendor(params InnerVendor[] vendors)
    {
        this.connectedVendors = new List<InnerVendor>();
        this.allVendors = vendors;
    }
    
    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        connectedVendors.Clear();
        foreach (var vendor in allVendors)
        {
            // The vendor is added and its handler attached before its Connect call. A vendor whose
            // connection fails therefore still stays in the list, and Disconnect later detaches
            // and disconnects it.
            connectedVendors.Add(vendor);
            vendor.NewMessage += this.OnVendorNewMessage;
            var result = vendor.Connect(connectRequestParameters);
            
            // Stops at the first cancelled or not-connected result and returns it as is. Vendors
            // after it are never connected, while earlier ones stay in the list.
            if (result.Cancelled || result.State != ConnectionState.Connected)
                return result;
        }
        return ConnectionResult.CreateSuccess(a.o.냵());
    }

    public override void OnConnected(CancellationToken token)
    {
        foreach (var vendor in connectedVendors)
            vendor.OnConnected(token);
    }
    
    public override void Disconnect()
    {
        // Detaching first keeps messages from a vendor that is being shut down from reaching
        // PushMessage.
        foreach (var vendor in connectedVendors)
        {
            vendor.NewMessage -= this.OnVendorNewMessage;
            vendor.Disconnect();
        }
        this.connectedVendors.Clear();
        
        base.Disconnect();
    }
    
    public override PingResult Ping()
    {
        // Pings only the first vendor, and only when the list is not empty and every vendor reports
        // connected.
        return connectedVendors.Count > 0 && connectedVendors.All(u => u.IsConnected) ? connectedVendors[0].Ping() : new PingResult { State = PingEnum.Disconnected };
    }
    
    public override IList<MessageRule> GetRules(CancellationToken token)
    {
        var list = base.GetRules(token);
        // Adds one rule, set to false, on top of whatever the base returns.
        list.Add(new MessageRule { Name = a.o.냚(), Value = false });
        return list;
    }
    
    public override IList<MessageExchange> GetExchanges(CancellationToken token)
    {
        // A single fixed exchange entry is reported, regardless of which inner vendors are
        // connected.
        return new List<MessageExchange>
        {
            new MessageExchange
            {
                Id = a.o.냇(),
                ExchangeName = a.o.넁(),
            },
        };
    }

    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
    {
        var list = new List<SymbolType>();
        // Results are concatenated with no de-duplication, so a type reported by two vendors
        // appears twice; GetSymbols below works the same way.
        foreach (var vendor in connectedVendors)
        {
            var types = vendor.GetSymbolTypes(token);
            if (types != null)
                list.AddRange(types.SymbolTypes);
        }

        return new MessageSymbolTypes {SymbolTypes = list};
    }
    
    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
    {
        var list = new List<MessageSymbol>();
        foreach (var vendor in connectedVendors)
        {
            var symbols = vendor.GetSymbols(token);
            if (symbols != null)
                list.AddRange(symbols);
        }
        return list;
    }
    
    public override IList<MessageAsset> GetAssets(CancellationToken token)
    {
        var dict = new Dictionary<string, MessageAsset>();
        foreach (var vendor in connectedVendors)
        {
            // Assets are keyed by Id, and later vendors overwrite earlier ones. For example, if
            // the first and second vendors both return an asset with Id X, the second vendor's
            // asset is kept.
            var assets = vendor.GetAssets(token);
            if (assets != null)
                foreach (var asset in assets)
                    dict[asset.Id] = asset;
        }
        
        return dict.Values.ToList();
    }
    
    public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
    {
        var aggregations = new List<string>();
        var periods = new List<Period>();
        var timeHistoryTypes = new List<HistoryType>();
        var tickHistoryTypes = new List<HistoryType>();
        
        foreach (var vendor in connectedVendors)
        {
            var metadata = vendor.GetHistoryMetadata(cancelationToken);
            if (metadata != null)
            {
                aggregations.AddRange(metadata.AllowedAggregations);
                periods.AddRange(metadata.AllowedPeriodsHistoryAggregationTime);
                timeHistoryTypes.AddRange(metadata.AllowedHistoryTypesHistoryAggregationTime);
                tickHistoryTypes.AddRange(metadata.AllowedHistoryTypesHistoryAggregationTick);
            }
        }
        
        // Each list is reduced with Distinct under default equality, so the result is the union of
        // what the vendors allow. A period offered by two vendors appears once.
        return new HistoryMetadata
        {
            AllowedAggregations = aggregations.Distinct().ToArray(),
            AllowedPeriodsHistoryAggregationTime = periods.Distinct().ToArray(),
            AllowedHistoryTypesHistoryAggregationTime = timeHistoryTypes.Distinct().ToArray(),
            AllowedHistoryTypesHistoryAggregationTick = tickHistoryTypes.Distinct().ToArray(),
        };
    }
    
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
    {
        // Falls back to the base implementation when no connected vendor owns the symbol.
        return TryGetVendor(requestParameters.SymbolId, out InnerVendor vendor) ? vendor.LoadHistory(requestParameters) : base.LoadHistory(requestParameters);
    }
    
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        // When no vendor owns the symbol, the request is dropped without any error.
        if (TryGetVendor(parameters.SymbolId, out InnerVendor vendor))
            vendor.SubscribeSymbol(parameters);
    }
    
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (TryGetVendor(parameters.SymbolId, out InnerVendor vendor))
            vendor.UnSubscribeSymbol(parameters);
    }
    
    protected bool TryGetVendor(string symbolId, out InnerVendor it)
    {
        // Picks the first vendor in connection order whose ContainsSymbol matches. If two vendors
        // claim the same id, the earlier one handles it.
        it = connectedVendors?.FirstOrDefault(u => u.ContainsSymbol(symbolId));
        return it != null;
    }
    
    private void OnVendorNewMessage(object sender, VendorEventArgs eventargs)
    {
        // Runs for NewMessage from every attached inner vendor and re-publishes the message as
        // this vendor's own.
        this.PushMessage(eventargs.Message);
    }
}
