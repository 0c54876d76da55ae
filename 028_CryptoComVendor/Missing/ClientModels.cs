using CryptoComVendor.API.Common;
using CryptoComVendor.API.Objects.Common;
using Newtonsoft.Json;

namespace Clients
{
    /// <summary>The channel kinds the Clients/ subscribe.</summary>
    internal enum ChannelType { Ticker, Trade, Quote, Book, DepthBook, Mark, Index, Funding }

    /// <summary>A symbol the Clients/ subscribe, by the exchange's instrument id.</summary>
    internal class VendorSymbol
    {
        public VendorSymbol(string id) => Id = id;

        public string Id { get; }
    }

    /// <summary>A spot symbol (SpotApiClient's subscriptions take these).</summary>
    internal class SpotSymbol : VendorSymbol
    {
        public SpotSymbol(string id) : base(id) { }
    }

    /// <summary>A symbol's channels on the market socket: those asked for and those a client adds itself.</summary>
    internal class SymbolSubscription
    {
        public SymbolSubscription(VendorSymbol symbol) => Symbol = symbol;

        public VendorSymbol Symbol { get; }
        public HashSet<ChannelType> Channels { get; } = new HashSet<ChannelType>();
        public HashSet<ChannelType> Incremental { get; } = new HashSet<ChannelType>();

        public bool Has(ChannelType channel) => Channels.Contains(channel) || Incremental.Contains(channel);
    }

    internal delegate void TickerHandler(VendorSymbol symbol, TickerUpdate update);
    internal delegate void TradeHandler(VendorSymbol symbol, TradeUpdate update);
    internal delegate void QuoteHandler(VendorSymbol symbol, QuoteUpdate update);

    /// <summary>A ticker push: the part's CryptoComTicker.</summary>
    internal class TickerUpdate : CryptoComTicker { }

    /// <summary>A trade push: the part's CryptoComTrade (API.Common).</summary>
    internal class TradeUpdate : CryptoComTrade { }

    /// <summary>A book push: the part's CryptoComResponseOrderBook with the book's time.</summary>
    internal class QuoteUpdate : CryptoComResponseOrderBook
    {
        [JsonProperty("t")]
        public long Timestamp { get; set; }

        public DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(Timestamp).UtcDateTime;
    }

    /// <summary>REST replies and items SpotApiClient/DerivativesApiClient read (nothing live calls their REST).</summary>
    internal class DataResponse<T> : CryptoComResponseData<T> { }

    internal class SpotInstrument
    {
        [JsonProperty("id")]
        public string Id { get; set; }
    }

    internal class RestTrade : CryptoComTrade { }

    internal class RestTicker : CryptoComTicker { }
}
