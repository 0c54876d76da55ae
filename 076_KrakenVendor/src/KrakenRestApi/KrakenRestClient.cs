/*
 * Wraps an HTTP JSON API behind typed, blocking methods and defines the classes its responses are
 * read into. Each public request method builds a relative path from a.h fragments, the caller's
 * pair and an optional trailing value, then passes it to Get. Get prefixes the base URL and
 * version, sends a GET on the one HttpClient owned by the instance, and deserializes the body into
 * ApiResponse<T> with Json.NET. Types carrying a JsonConverter attribute are read by that
 * converter; the others map JSON keys through their JsonProperty names. Disposing the client
 * releases its HttpClient.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Threading;
using Newtonsoft.Json;

namespace KrakenRestApi {
  internal sealed class KrakenRestClient : IDisposable {
    /// <summary>
    /// Placed directly before the a.h.낽() text in every request URL, so any separator it needs must
    /// already be part of this value or of that fragment.
    /// </summary>
    private readonly String baseUrl;

    /// <summary>
    /// Defaults to 0 and is written as plain decimal digits between two a.h fragments in every URL.
    /// </summary>
    private readonly Int32 apiVersion;

    /// <summary>
    /// Created once per instance and reused by every request until Dispose runs.
    /// </summary>
    private readonly HttpClient httpClient;

    public KrakenRestClient(String baseUrl, Int32 apiVersion = 0) {
      this.baseUrl = baseUrl;
      this.apiVersion = apiVersion;
      this.httpClient = new HttpClient();
    }

    /// <summary>
    /// After this runs, any later request fails inside Send, because HttpClient throws
    /// ObjectDisposedException once it has been disposed.
    /// </summary>
    public void Dispose() => (this.httpClient as IDisposable)?.Dispose();

    /// <summary>
    /// The result dictionary takes its keys from whatever keys the JSON result object holds, and
    /// each value is mapped to an AssetInfo.
    /// </summary>
    public ApiResponse<Dictionary<String, AssetInfo>> GetAssets(CancellationToken cancellationToken) => this.Get<Dictionary<String, AssetInfo>>(a.h.낟(), cancellationToken);
    public ApiResponse<Dictionary<String, AssetPairInfo>> GetAssetPairs(CancellationToken cancellationToken) => this.Get<Dictionary<String, AssetPairInfo>>(a.h.냆(), cancellationToken);
    /// <summary>
    /// The pair is appended as given, with no URL encoding. For example, pair "X" with interval 60
    /// gives a.h.냘() + "X" + a.h.날() + "60". A null interval leaves only the prefix and the pair.
    /// </summary>
    public ApiResponse<OhlcResult> GetOhlc(String pair, Int32? interval, CancellationToken cancellationToken) {
      String url = a.h.냘() + pair;
      if (interval.HasValue) {
        url = $"{url}{a.h.날()}{interval}";
      }
      return this.Get<OhlcResult>(url, cancellationToken);
    }
    /// <summary>
    /// Uses the same pattern as GetOhlc: the count and its a.h.낺() separator are added only when
    /// count has a value.
    /// </summary>
    public ApiResponse<OrderBookResult> GetOrderBook(String pair, Int32? count, CancellationToken cancellationToken) {
      String url = a.h.남() + pair;
      if (count.HasValue) {
        url = $"{url}{a.h.낺()}{count}";
      }
      return this.Get<OrderBookResult>(url, cancellationToken);
    }
    /// <summary>
    /// The since value is appended after the a.h.냸() fragment only when it is supplied, so passing
    /// null asks without that parameter.
    /// </summary>
    public ApiResponse<KrakenTradeResponse> GetTrades(String pair, Int64? since, CancellationToken cancellationToken) {
      String url = a.h.낚() + pair;
      if (since.HasValue) {
        url = $"{url}{a.h.냸()}{since}";
      }
      return this.Get<KrakenTradeResponse>(url, cancellationToken);
    }
    /// <summary>
    /// Reuses the a.h.냸() fragment that GetTrades uses, so both endpoints build their since
    /// parameter the same way.
    /// </summary>
    public ApiResponse<SpreadResult> GetSpread(String pair, Int64? since, CancellationToken cancellationToken) {
      String url = a.h.낸() + pair;
      if (since.HasValue) {
        url = $"{url}{a.h.냸()}{since}";
      }
      return this.Get<SpreadResult>(url, cancellationToken);
    }
    public ApiResponse<TickerList> GetTicker(String pair, CancellationToken cancellationToken) => this.Get<TickerList>(a.h.낦() + pair, cancellationToken);

    /// <summary>
    /// Builds the full URI by plain concatenation: baseUrl, a.h.낽(), apiVersion, a.h.냵(), then
    /// path. A non-success status throws with the reason phrase, or with the status code name when
    /// the phrase is null. A successful body is streamed into Json.NET without first being read
    /// into a string. Errors in the returned envelope are passed back unexamined, so callers must
    /// check them.
    /// </summary>
    private ApiResponse<T> Get<T>(String path, CancellationToken cancellationToken) {
      Uri uri = new Uri($"{this.baseUrl}{a.h.낽()}{this.apiVersion}{a.h.냵()}{path}");
      // Send blocks the calling thread; the token can cancel both the send and the later
      // ReadAsStream.
      HttpResponseMessage response = this.httpClient.Send(new HttpRequestMessage(HttpMethod.Get, uri), cancellationToken);
      if (!response.IsSuccessStatusCode) {
        throw new Exception(response.ReasonPhrase ?? response.StatusCode.ToString());
      }
      using Stream stream = response.Content.ReadAsStream(cancellationToken);
      using StreamReader streamReader = new StreamReader(stream);
      using JsonTextReader jsonReader = new JsonTextReader(streamReader);
      // The using declarations above dispose the JSON reader, the stream reader and the stream
      // when this method returns.
      return new JsonSerializer().Deserialize<ApiResponse<T>>(jsonReader);
    }
  }
  /// <summary>
  /// The setters are private, but Json.NET still fills them because each property carries a
  /// JsonProperty attribute. Keys missing from the JSON leave the field at null or 0.
  /// </summary>
  internal class AssetInfo {
    String assetClass;
    [JsonProperty("aclass")]
    public String AssetClass { get => assetClass; private set => assetClass = value; }

    String alternativeName;
    [JsonProperty("altname")]
    public String AlternativeName { get => alternativeName; private set => alternativeName = value; }

    Int32 decimals;
    [JsonProperty("decimals")]
    public Int32 Decimals { get => decimals; private set => decimals = value; }

    Int32 displayDecimals;
    [JsonProperty("display_decimals")]
    public Int32 DisplayDecimals { get => displayDecimals; private set => displayDecimals = value; }
  }
  /// <summary>
  /// Fees and FeesMaker are read through FeeSchedule's converter. Absent keys leave arrays and
  /// strings null and integers 0.
  /// </summary>
  internal class AssetPairInfo {
    String alternativeName;
    [JsonProperty("altname")]
    public String AlternativeName { get => alternativeName; private set => alternativeName = value; }

    String assetClassBase;
    [JsonProperty("aclass_base")]
    public String AssetClassBase { get => assetClassBase; private set => assetClassBase = value; }

    String assetBase;
    [JsonProperty("base")]
    public String AssetBase { get => assetBase; private set => assetBase = value; }

    String assetClassQuote;
    [JsonProperty("aclass_quote")]
    public String AssetClassQuote { get => assetClassQuote; private set => assetClassQuote = value; }

    String assetQuote;
    [JsonProperty("quote")]
    public String AssetQuote { get => assetQuote; private set => assetQuote = value; }

    String lot;
    [JsonProperty("lot")]
    public String Lot { get => lot; private set => lot = value; }

    Int32 pairDecimals;
    [JsonProperty("pair_decimals")]
    public Int32 PairDecimals { get => pairDecimals; private set => pairDecimals = value; }

    Int32 lotDecimals;
    [JsonProperty("lot_decimals")]
    public Int32 LotDecimals { get => lotDecimals; private set => lotDecimals = value; }

    Int32 lotMultiplier;
    [JsonProperty("lot_multiplier")]
    public Int32 LotMultiplier { get => lotMultiplier; private set => lotMultiplier = value; }

    Int32[] leverageBuy;
    [JsonProperty("leverage_buy")]
    public Int32[] LeverageBuy { get => leverageBuy; private set => leverageBuy = value; }

    Int32[] leverageSell;
    [JsonProperty("leverage_sell")]
    public Int32[] LeverageSell { get => leverageSell; private set => leverageSell = value; }

    FeeSchedule fees;
    [JsonProperty("fees")]
    public FeeSchedule Fees { get => fees; private set => fees = value; }

    FeeSchedule feesMaker;
    [JsonProperty("fees_maker")]
    public FeeSchedule FeesMaker { get => feesMaker; private set => feesMaker = value; }

    String feeVolumeCurrency;
    [JsonProperty("fee_volume_currency")]
    public String FeeVolumeCurrency { get => feeVolumeCurrency; private set => feeVolumeCurrency = value; }

    Int32 marginCall;
    [JsonProperty("margin_call")]
    public Int32 MarginCall { get => marginCall; private set => marginCall = value; }

    Int32 marginStop;
    [JsonProperty("margin_stop")]
    public Int32 MarginStop { get => marginStop; private set => marginStop = value; }
  }
  /// <summary>
  /// Neither property has a JSON attribute, and both setters are internal. Values therefore come
  /// from code in this assembly rather than from Json.NET key mapping.
  /// </summary>
  internal class OrderBook {
    OrderBookEntry[] bids;
    public OrderBookEntry[] Bids {
      get => bids;

      internal set => bids = value;
    }

    OrderBookEntry[] asks;
    public OrderBookEntry[] Asks {
      get => asks;

      internal set => asks = value;
    }
  }
  /// <summary>
  /// All setters are internal, so instances are populated in code rather than by default Json.NET
  /// mapping.
  /// </summary>
  internal class OrderBookEntry {
    Int32 timestamp;
    public Int32 Timestamp {
      get => timestamp;

      internal set => timestamp = value;
    }
    Decimal price;
    public Decimal Price {
      get => price;

      internal set => price = value;
    }
    Decimal volume;
    public Decimal Volume {
      get => volume;

      internal set => volume = value;
    }
  }
  /// <summary>
  /// Json.NET hands the whole value to the named converter, so the inherited JsonProperty on LastId
  /// takes effect only if that converter uses it.
  /// </summary>
  [JsonConverter(typeof(KrakenDepthResponseConverter))]
  internal sealed class OrderBookResult : PairResult<OrderBook> {
  }
  /// <summary>
  /// A map from Double to Double filled by the converter named in its attribute. Lookups need the
  /// exact same double key.
  /// </summary>
  [JsonConverter(typeof(KrakenValuePairListConverter))]
  internal sealed class FeeSchedule : Dictionary<Double, Double> {
  }
  /// <summary>
  /// Like the other entry types, every setter is internal, so the converter named on OhlcResult is
  /// the way values arrive during deserialization.
  /// </summary>
  internal sealed class OhlcEntry {
    Int32 timestamp;
    public Int32 Timestamp {
      get => timestamp;

      internal set => timestamp = value;
    }
    Decimal open;
    public Decimal Open {
      get => open;

      internal set => open = value;
    }
    Decimal high;
    public Decimal High {
      get => high;

      internal set => high = value;
    }
    Decimal low;
    public Decimal Low {
      get => low;

      internal set => low = value;
    }
    Decimal close;
    public Decimal Close {
      get => close;

      internal set => close = value;
    }
    Decimal vwap;
    public Decimal Vwap {
      get => vwap;

      internal set => vwap = value;
    }
    Decimal volume;
    public Decimal Volume {
      get => volume;

      internal set => volume = value;
    }
    Int32 count;
    public Int32 Count {
      get => count;

      internal set => count = value;
    }
  }
  [JsonConverter(typeof(KrakenOhlcResponseConverter))]
  internal sealed class OhlcResult : PairResult<OhlcEntry[]> {
  }
  /// <summary>
  /// Base class for results that hold one pair's data. Each subclass fixes T and names its own
  /// converter. AssetPair and Data have no JSON mapping of their own, and LastId maps to the "last"
  /// key.
  /// </summary>
  internal abstract class PairResult<T> {
    String assetPair;
    public String AssetPair {
      get => assetPair;

      internal set => assetPair = value;
    }
    
    T data;
    public T Data {
      get => data;

      internal set => data = value;
    }
    
    Int64 lastId;
    [JsonProperty("last")]
    public Int64 LastId {
      get => lastId;

      internal set => lastId = value;
    }
  }
  /// <summary>
  /// Outer object of every response: the "error" key becomes Errors and the "result" key becomes
  /// Result. A converter on T is applied only to the value under "result".
  /// </summary>
  internal sealed class ApiResponse<T> {
    String[] errors;
    [JsonProperty("error")]
    public String[] Errors { get => errors; private set => errors = value; }

    T result;
    [JsonProperty("result")]
    public T Result { get => result; private set => result = value; }
  }
  /// <summary>
  /// Unlike the other entry types, Timestamp is a Decimal here rather than an Int32.
  /// </summary>
  internal sealed class SpreadEntry : ITimestamped {
    Decimal timestamp;
    public Decimal Timestamp {
      get => timestamp;

      internal set => timestamp = value;
    }
    Decimal bid;
    public Decimal Bid {
      get => bid;

      internal set => bid = value;
    }
    Decimal ask;
    public Decimal Ask {
      get => ask;

      internal set => ask = value;
    }
    /// <summary>
    /// Joins the three values with a.h.냐() between them. Each Decimal is formatted with the current
    /// culture, so decimal separators can differ between machines.
    /// </summary>
    public override String ToString() => $"{Timestamp}{a.h.냐()}{Bid}{a.h.냐()}{Ask}";
  }
  [JsonConverter(typeof(KrakenSpreadResponseConverter))]
  internal sealed class SpreadResult : PairResult<SpreadEntry[]> {
  }
  /// <summary>
  /// Carries its own AssetPair because TickerList is a plain list, not a keyed map. Every setter is
  /// internal.
  /// </summary>
  internal sealed class TickerInfo {
    String assetPair;
    public String AssetPair {
      get => assetPair;

      internal set => assetPair = value;
    }
    Decimal askPrice;
    public Decimal AskPrice {
      get => askPrice;

      internal set => askPrice = value;
    }
    Decimal askWholeLotVolume;
    public Decimal AskWholeLotVolume {
      get => askWholeLotVolume;

      internal set => askWholeLotVolume = value;
    }
    Decimal askLotVolume;
    public Decimal AskLotVolume {
      get => askLotVolume;

      internal set => askLotVolume = value;
    }
    Decimal bidPrice;
    public Decimal BidPrice {
      get => bidPrice;

      internal set => bidPrice = value;
    }
    Decimal bidWholeLotVolume;
    public Decimal BidWholeLotVolume {
      get => bidWholeLotVolume;

      internal set => bidWholeLotVolume = value;
    }
    Decimal bidLotVolume;
    public Decimal BidLotVolume {
      get => bidLotVolume;

      internal set => bidLotVolume = value;
    }
    Decimal lastPrice;
    public Decimal LastPrice {
      get => lastPrice;

      internal set => lastPrice = value;
    }
    Decimal lastLotVolume;
    public Decimal LastLotVolume {
      get => lastLotVolume;

      internal set => lastLotVolume = value;
    }
    Decimal todayVolume;
    public Decimal TodayVolume {
      get => todayVolume;

      internal set => todayVolume = value;
    }
    Decimal h24Volume;
    public Decimal H24Volume {
      get => h24Volume;

      internal set => h24Volume = value;
    }
    Decimal todayVolumeWeightedAveragePrice;
    public Decimal TodayVolumeWeightedAveragePrice {
      get => todayVolumeWeightedAveragePrice;

      internal set => todayVolumeWeightedAveragePrice = value;
    }
    Decimal h24VolumeWeightedAveragePrice;
    public Decimal H24VolumeWeightedAveragePrice {
      get => h24VolumeWeightedAveragePrice;

      internal set => h24VolumeWeightedAveragePrice = value;
    }
    Int32 todayTrades;
    public Int32 TodayTrades {
      get => todayTrades;

      internal set => todayTrades = value;
    }
    Int32 h24Trades;
    public Int32 H24Trades {
      get => h24Trades;

      internal set => h24Trades = value;
    }
    Decimal todayLow;
    public Decimal TodayLow {
      get => todayLow;

      internal set => todayLow = value;
    }
    Decimal h24Low;
    public Decimal H24Low {
      get => h24Low;

      internal set => h24Low = value;
    }
    Decimal todayHigh;
    public Decimal TodayHigh {
      get => todayHigh;

      internal set => todayHigh = value;
    }
    Decimal h24High;
    public Decimal H24High {
      get => h24High;

      internal set => h24High = value;
    }
    Decimal todayOpen;
    public Decimal TodayOpen {
      get => todayOpen;

      internal set => todayOpen = value;
    }
  }
  /// <summary>
  /// Read as a whole by the named converter, which produces one TickerInfo per list element.
  /// </summary>
  [JsonConverter(typeof(KrakenTickerListConverter))]
  internal sealed class TickerList : List<TickerInfo> {
  }
}
