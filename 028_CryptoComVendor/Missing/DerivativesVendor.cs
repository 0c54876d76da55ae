global using CryptoComSymbol = CryptoComVendor.API.Objects.CryptoComSymbol;
global using CryptoComFunding = CryptoComVendor.API.Objects.Common.CryptoComSymbolFundingRate;
global using CryptoComMarkPrice = CryptoComVendor.API.Objects.Common.CryptoComSymbolMarkPrice;
global using CryptoComLastPrice = CryptoComVendor.API.Objects.Common.CryptoComSymbolIndexPrice;
global using CryptoComCandle = CryptoComVendor.API.Objects.Common.CryptoComResponseCandlestick;
global using ICryptoComInstrument = CryptoComVendor.API.Interfaces.ICryptoComInstrument;
using Clients;
using CryptoComVendor.Api.Connection;
using CryptoComVendor.API.Common;
using CryptoComVendor.API.Enums;
using CryptoComVendor.Protocol.V2;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CryptoComVendor.API.Objects
{
    /// <summary>What CryptoComSymbol implements beside the instrument (nothing reads a member of it).</summary>
    internal interface ICryptoComSymbolInfo { }
}

namespace CryptoComVendor.API
{
    internal delegate void LastPriceHandler(CryptoComSymbol symbol, CryptoComLastPrice lastPrice);
    internal delegate void FundingHandler(CryptoComSymbol symbol, CryptoComFunding funding);
    internal delegate void MarkPriceHandler(CryptoComSymbol symbol, CryptoComMarkPrice markPrice);

    /// <summary>A symbol with price channels (mark, index).</summary>
    internal class CryptoComPricedSymbol : CryptoComSymbol { }

    /// <summary>A derivatives instrument (perpetual, future, index) of the instrument list.</summary>
    internal class CryptoComDerivativesSymbol : CryptoComPricedSymbol
    {
        [JsonProperty("underlying_symbol")]
        public string Underlying { get; set; }
    }

    internal static class CryptoComPeriodConverter
    {
        /// <summary>The exchange's candle interval of a period; none where CryptoComPeriod has no such interval.</summary>
        internal static CryptoComPeriod? ToInterval(Period period) => Array.IndexOf(넌.TradingConverters.Periods, period) is int i and >= 0 ? (CryptoComPeriod)i : null;
    }

    /// <summary>A symbol the market stream subscribes, with the symbol its pushes are handed with.</summary>
    internal class ApiSymbol : VendorSymbol
    {
        public ApiSymbol(CryptoComSymbol symbol) : base(symbol.Id) => Symbol = symbol;

        public CryptoComSymbol Symbol { get; }
    }

    /// <summary>
    /// The market stream of a vendor (written from its calls): the part's DerivativesApiClient (quotes, trades, book
    /// by channel) under the vendor's names; a symbol's first channel also subscribes its ticker (the day bar).
    /// </summary>
    internal abstract class CryptoComApiBase : DerivativesApiClient
    {
        protected CryptoComApiBase(ClientSettings settings) : base(settings) { }

        internal void SubscribeQuotes(CryptoComSymbol symbol, bool incremental) => Subscribe(new ApiSymbol(symbol), ChannelType.Quote, incremental);
        internal void SubscribeLevel2(CryptoComSymbol symbol, bool incremental) => Subscribe(new ApiSymbol(symbol), ChannelType.Book, incremental);
        internal void SubscribeTrades(CryptoComSymbol symbol, bool incremental) => Subscribe(new ApiSymbol(symbol), ChannelType.Trade, incremental);
        internal void UnsubscribeQuotes(CryptoComSymbol symbol, bool incremental) => Unsubscribe(new ApiSymbol(symbol), ChannelType.Quote, incremental);
        internal void UnsubscribeLevel2(CryptoComSymbol symbol, bool incremental) => Unsubscribe(new ApiSymbol(symbol), ChannelType.Book, incremental);
        internal void UnsubscribeTrades(CryptoComSymbol symbol, bool incremental) => Unsubscribe(new ApiSymbol(symbol), ChannelType.Trade, incremental);

        protected override void OnSymbolSubscribed(SymbolSubscription subscription)
        {
            base.OnSymbolSubscribed(subscription);
            Subscribe(subscription.Symbol, ChannelType.Ticker, true);
        }

        protected override void OnSymbolUnsubscribed(SymbolSubscription subscription)
        {
            Unsubscribe(subscription.Symbol, ChannelType.Ticker, true);
            base.OnSymbolUnsubscribed(subscription);
        }
    }

    /// <summary>
    /// The derivatives market's API (written from CryptoComDerivativesVendor's calls): instruments and candles over the
    /// public REST, and the mark, index-price and funding channels (a perpetual's funding comes with its first channel).
    /// </summary>
    internal class CryptoComDerivativesApi : CryptoComApiBase
    {
        private readonly PublicApi rest;
        private LastPriceHandler lastPrice;
        private FundingHandler funding;
        private MarkPriceHandler markPrice;

        public CryptoComDerivativesApi(PublicApi rest) : base(rest.Settings) => this.rest = rest;

        internal PublicApi Rest => rest;

        internal void AddHandler(LastPriceHandler handler) => lastPrice += handler;
        internal void AddHandler(FundingHandler handler) => funding += handler;
        internal void AddHandler(MarkPriceHandler handler) => markPrice += handler;
        internal void RemoveHandler(LastPriceHandler handler) => lastPrice -= handler;
        internal void RemoveHandler(FundingHandler handler) => funding -= handler;
        internal void RemoveHandler(MarkPriceHandler handler) => markPrice -= handler;

        internal CryptoComDerivativesSymbol[] LoadSymbols(CancellationToken token, out string error) =>
            Call(() => rest.GetInstruments(token).ToObject<CryptoComDerivativesSymbol[]>(), out error);

        /// <summary>The count of candles of the interval ending at the time.</summary>
        internal CryptoComCandle[] GetCandles(CryptoComSymbol symbol, CryptoComPeriod? interval, DateTime from, DateTime to, int count, CancellationToken token, out string error)
        {
            if (interval is not CryptoComPeriod period)
            {
                error = nameof(CryptoComPeriod) + ": " + interval;
                return [];
            }
            return Call(() => rest.GetCandles(symbol.Id, period.GetEnumMember(), count, to, token).ToObject<CryptoComCandle[]>(), out error);
        }

        private static T[] Call<T>(Func<T[]> call, out string error) => 냶.CryptoComSpotClient.Rest(call, out error);

        internal void SubscribeIndexPrice(CryptoComPricedSymbol symbol, bool incremental) => Subscribe(new ApiSymbol(symbol), ChannelType.Index, incremental);
        internal void SubscribeMarkPrice(CryptoComPricedSymbol symbol, bool incremental) => Subscribe(new ApiSymbol(symbol), ChannelType.Mark, incremental);
        internal void UnsubscribeIndexPrice(CryptoComSymbol symbol, bool incremental) => Unsubscribe(new ApiSymbol(symbol), ChannelType.Index, incremental);
        internal void UnsubscribeMarkPrice(CryptoComSymbol symbol, bool incremental) => Unsubscribe(new ApiSymbol(symbol), ChannelType.Mark, incremental);

        protected override void OnSymbolSubscribed(SymbolSubscription subscription)
        {
            base.OnSymbolSubscribed(subscription);
            if ((subscription.Symbol as ApiSymbol)?.Symbol.IsPerpetual == true)
                Subscribe(subscription.Symbol, ChannelType.Funding, true);
        }

        protected override void OnSymbolUnsubscribed(SymbolSubscription subscription)
        {
            if ((subscription.Symbol as ApiSymbol)?.Symbol.IsPerpetual == true)
                Unsubscribe(subscription.Symbol, ChannelType.Funding, true);
            base.OnSymbolUnsubscribed(subscription);
        }

        protected override string GetChannelName(VendorSymbol item, ChannelType channel) => channel switch
        {
            ChannelType.Mark => $"{CryptoComWSChannels.Mark}.{item.Id}",
            ChannelType.Index => $"{CryptoComWSChannels.Index}.{item.Id}",
            ChannelType.Funding => $"{CryptoComWSChannels.Funding}.{item.Id}",
            _ => base.GetChannelName(item, channel),
        };

        protected override void ProcessChannelMessage(SymbolSubscription subscription, string n, JObject json)
        {
            var symbol = (subscription.Symbol as ApiSymbol)?.Symbol;
            if (n == CryptoComWSChannels.Mark)
                foreach (var price in json["data"]?.ToObject<CryptoComMarkPrice[]>() ?? [])
                    markPrice?.Invoke(symbol, price);
            else if (n == CryptoComWSChannels.Index)
                foreach (var price in json["data"]?.ToObject<CryptoComLastPrice[]>() ?? [])
                    lastPrice?.Invoke(symbol, price);
            else if (n == CryptoComWSChannels.Funding)
                foreach (var rate in json["data"]?.ToObject<CryptoComFunding[]>() ?? [])
                    funding?.Invoke(symbol, rate);
            else
                base.ProcessChannelMessage(subscription, n, json);
        }
    }

    /// <summary>
    /// A market's vendor over its API (written from CryptoComDerivativesVendor's calls): a client of the composite whose
    /// quotes, trades and book come from the API's stream and whose day bar from its ticker; the periods its candles
    /// come in, a requested period mapped to the longest of them not above it.
    /// </summary>
    internal abstract class CryptoComVendorBase : MarketDataClient
    {
        private readonly CryptoComApiBase marketApi;

        protected CryptoComVendorBase(CryptoComDerivativesApi api) : base(api.Rest, SymbolType.Futures, null)
        {
            marketApi = api;
            Hook(api);
            api.TickerUpdated += OnTicker;
        }

        public override bool IsConnected { get => marketApi.IsConnected; protected set { } }

        protected abstract Period[] AllowedPeriods { get; }

        protected Period GetSupportedPeriod(Period period) => AllowedPeriods.Where(p => p.Ticks <= period.Ticks).DefaultIfEmpty(AllowedPeriods[0]).Last();

        protected MessageAsset CreateMessageAsset(string asset) => new MessageAsset { Id = asset, Name = asset };

        internal abstract CryptoComSymbol GetSymbolById(string symbolId);

        internal override bool ContainsSymbol(string symbolId) => GetSymbolById(symbolId) != null;

        public override ExchangeSymbol GetSymbol(string symbolId) => GetSymbolById(symbolId) is CryptoComSymbol s
            ? new ExchangeSymbol { Id = s.Id, Base = s.BaseCurrency, Quote = s.FormattedQuoteCurrencyName, PriceTickSize = s.PriceTickSize, IsIndex = s.IsIndex }
            : null;

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var metadata = base.GetHistoryMetadata(cancelationToken);
            metadata.AllowedPeriodsHistoryAggregationTime = AllowedPeriods;
            return metadata;
        }

        protected virtual void UpdateDayBarChange(DayBar dayBar, CryptoComTicker ticker) { }

        private void OnTicker(VendorSymbol symbol, TickerUpdate ticker)
        {
            var dayBar = new DayBar(symbol.Id, ticker.Time)
            {
                High = ticker.High24 ?? double.NaN,
                Low = ticker.Low24 ?? double.NaN,
                Last = ticker.LastPrice ?? double.NaN,
                Bid = ticker.BidPrice ?? double.NaN,
                Ask = ticker.AskPrice ?? double.NaN,
                Volume = ticker.Volume24 ?? double.NaN,
                OpenInterest = ticker.OpenInterest ?? double.NaN,
            };
            if (ticker.Change24.HasValue)
                UpdateDayBarChange(dayBar, ticker);
            PushMessage(dayBar);
        }
    }
}

namespace CryptoComVendor.Protocol.V2
{
    /// <summary>The derivatives market's data client Connect builds: the part's derivatives vendor over its API.</summary>
    internal class DerivativeMarketDataClient : API.CryptoComDerivativesVendor
    {
        public DerivativeMarketDataClient(DerivativePublicApi api) : base(new API.CryptoComDerivativesApi(api)) { }
    }
}
