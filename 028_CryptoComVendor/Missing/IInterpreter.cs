using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CryptoComVendor.Protocol.V2
{
    /// <summary>
    /// A market client the live Connect puts into the composite (the composite's InnerVendor under the name
    /// CryptoComVendor.cs uses), with the per-client calls TradingCompositeVendor makes.
    /// </summary>
    internal abstract class IInterpreter : global::Core.InnerVendor
    {
        public abstract ExchangeSymbol GetSymbol(string symbolId);
        internal override bool ContainsSymbol(string symbolId) => GetSymbol(symbolId) != null;
        public virtual IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters, int progressFrom, int progressTo) => base.GetTrades(parameters) ?? new List<MessageTrade>();
        public virtual IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters, int progressFrom, int progressTo) => base.GetOrdersHistory(parameters) ?? new List<MessageOrderHistory>();
    }

    /// <summary>The composite CryptoComVendor.cs builds: Core's CompositeVendor over market clients.</summary>
    internal class CompositeVendor : global::Core.CompositeVendor
    {
        protected readonly List<IInterpreter> clients;

        public CompositeVendor(params IInterpreter[] vendors) : base(vendors)
        {
            this.clients = vendors.ToList();
        }

        protected bool TryGetClient(string symbolId, out IInterpreter client)
        {
            client = TryGetVendor(symbolId, out var vendor) ? vendor as IInterpreter : null;
            return client != null;
        }
    }

    /// <summary>A symbol of one market client (the trading vendor's ITradingInstrument: its requests read the id).</summary>
    internal class ExchangeSymbol : global::CryptoComVendor.API.Objects.Common.CryptoComBaseData, 냶.ITradingInstrument
    {
        public string Id { get; set; }
        public string Base { get; set; }
        public string Quote { get; set; }
        public string BaseCurrency => Base;
        public string QuoteCurrency => Quote;
        public double? PriceTickSize { get; set; }
        public bool IsIndex { get; set; }
        public bool MarginTradingEnabled { get; set; }
        /// <summary>The leverage an order's balance is reckoned at (the balance itself where none is chosen).</summary>
        public double Leverage { get; set; } = 1;
        public string FormattedQuoteCurrencyName => FormatCurrencyName(Quote);
    }

    /// <summary>A market client that trades (the type GetClient hands back).</summary>
    internal abstract class ExchangeClient : IInterpreter
    {
    }

    internal interface IExchangeVendor
    {
        ExchangeClient GetClient(ExchangeSymbol symbol);
        ExchangeSymbol GetExchangeSymbol(string symbol);

        /// <summary>The balance calculator's names (as IExchangeVendor): a symbol's exchange symbol and the client keeping its balances.</summary>
        냶.ITradingInstrument GetDerivativeBySymbolId(string symbolId) => GetExchangeSymbol(symbolId);
        냶.IBalancesProvider GetBalancesProviderByDerivative(냶.ITradingInstrument symbol) => symbol is ExchangeSymbol s ? GetClient(s) as 냶.IBalancesProvider : null;
    }

    /// <summary>The vendor the order types read (IMarginTrading, as the spot vendor CryptoComSpotVendor names it).</summary>
    internal interface IMarginTradingVendor : 넌.IMarginTrading { }
}

namespace 냶
{
    /// <summary>A symbol of a derivatives market client (the balance calculator reckons its balance with leverage).</summary>
    internal class DerivativeSymbol : CryptoComVendor.Protocol.V2.ExchangeSymbol { }
}
