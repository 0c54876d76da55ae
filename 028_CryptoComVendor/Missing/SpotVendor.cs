using Clients;
using CryptoComVendor.API.Enums;
using CryptoComVendor.API.Objects.Common;
using CryptoComVendor.Protocol.V2;
using 넌;

namespace 냶
{
    /// <summary>
    /// The client of the spot vendor CryptoComSpotVendor (written from its calls): the part's SpotApiClient (quotes, book and trades
    /// by channel) under the vendor's call names, with the instruments and candles of the market's public REST.
    /// </summary>
    internal class CryptoComSpotClient : SpotApiClient
    {
        internal readonly PublicApi Api;

        public CryptoComSpotClient(PublicApi api) : base(api.Settings) => Api = api;

        internal bool 낿(CancellationToken token, out string error) => Connect(token, out error);
        internal void 낿() => Disconnect();

        internal SpotPair[] 낒(CancellationToken token, out string error) => Rest(() => Api.GetInstruments(token).ToObject<SpotPair[]>(), out error);

        /// <summary>The count of candles of the period ending at the time.</summary>
        internal SpotCandle[] 낿(ITradingInstrument symbol, CryptoComPeriod period, DateTime to, long count, CancellationToken token, out string error) =>
            Rest(() => Api.GetCandles(symbol.Id, period.GetEnumMember(), count, to, token).ToObject<SpotCandle[]>(), out error);

        internal static T[] Rest<T>(Func<T[]> call, out string error)
        {
            error = null;
            try
            {
                return call();
            }
            catch (Exception ex)
            {
                error = ex.GetBaseException().Message;
                return [];
            }
        }

        internal void 낭(ITradingInstrument symbol, bool incremental) => Subscribe(new SpotSymbol(symbol.Id), ChannelType.Quote, incremental);
        internal void 넌(ITradingInstrument symbol, bool incremental) => Subscribe(new SpotSymbol(symbol.Id), ChannelType.Book, incremental);
        internal void 낿(ITradingInstrument symbol, bool incremental) => Subscribe(new SpotSymbol(symbol.Id), ChannelType.Trade, incremental);
        internal void 낰(ITradingInstrument symbol, bool incremental) => Unsubscribe(new SpotSymbol(symbol.Id), ChannelType.Quote, incremental);
        internal void 낣(ITradingInstrument symbol, bool incremental) => Unsubscribe(new SpotSymbol(symbol.Id), ChannelType.Book, incremental);
        internal void 냶(ITradingInstrument symbol, bool incremental) => Unsubscribe(new SpotSymbol(symbol.Id), ChannelType.Trade, incremental);
    }

    /// <summary>A spot pair as CryptoComSpotVendor keeps it: the part's Instrument.</summary>
    internal class SpotPair : Instrument { }
}

namespace 넌
{
    /// <summary>The instrument's base: the part's currency-name formatting.</summary>
    internal abstract class InstrumentBase : CryptoComBaseData
    {
        protected string 낿(string currency) => FormatCurrencyName(currency);
    }

    /// <summary>A candle of CryptoComSpotVendor's history: the part's CryptoComResponseCandlestick.</summary>
    internal class SpotCandle : CryptoComResponseCandlestick { }

    /// <summary>A vendor that says whether it trades on margin (the order types read it): the part's IMarginTradingSupport.</summary>
    internal interface IMarginTrading : CryptoComVendor.API.IMarginTradingSupport { }
}

namespace CryptoComVendor.Protocol.V2
{
    /// <summary>The spot market's data client Connect builds: the part's spot vendor CryptoComSpotVendor (market data only, no margin).</summary>
    internal class SpotMarketDataClient : 냶.CryptoComSpotVendor
    {
        public SpotMarketDataClient(SpotPublicApi api, bool isLive) : base(new 냶.CryptoComSpotClient(api), false) { }
    }
}
