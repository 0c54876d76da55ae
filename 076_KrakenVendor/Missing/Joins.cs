// The part names several of its own types under more than one name: the vendor (KrakenVendor.cs), the JSON converters
// (src/KrakenAPI/Converters.cs) and the REST models (src/KrakenRestApi/KrakenRestClient.cs, namespace KrakenRestApi) each use their own. These aliases point
// every name at the one type that holds what the callers use (the fullest copy); no type is written twice.
global using KrakenAPI;
global using KrakenRestApi;
global using KrakenVendor.Common;

// The vendor's names.
global using SymbolSubscription = KrakenVendor.SubscriptionCounter;
global using KrakenAsset = KrakenRestApi.AssetInfo;
global using KrakenAssetPair = KrakenRestApi.AssetPairInfo;
global using KrakenTicker = KrakenRestApi.SpreadEntry;            // one row of recent bid/ask (time, bid, ask)
global using KrakenTickers = KrakenRestApi.SpreadResult;
global using KrakenTrades = KrakenAPI.KrakenTradeResponse;
global using KrakenOhlc = KrakenRestApi.OhlcResult;
global using KrakenOhlcBar = KrakenRestApi.OhlcEntry;
global using KrakenOrderBookResult = KrakenRestApi.OrderBookResult;
global using KrakenOrderBook = KrakenRestApi.OrderBook;
global using KrakenTimestampedItem = KrakenVendor.Common.ITimestamped;

// The JSON side's names (KrakenAPI).
global using KrakenDataObject = KrakenVendor.Common.ITimestamped;
global using KrakenOrderSide = KrakenVendor.Common.OrderSideKind;
global using KrakenDepthResponse = KrakenRestApi.OrderBookResult;
global using KrakenDepth = KrakenRestApi.OrderBook;
global using KrakenDepthData = KrakenRestApi.OrderBookEntry;
global using KrakenValuePairList = KrakenRestApi.FeeSchedule;
global using KrakenSpreadResponse = KrakenRestApi.SpreadResult;
global using KrakenSpreadData = KrakenRestApi.SpreadEntry;
global using KrakenOhlcResponse = KrakenRestApi.OhlcResult;
global using KrakenOhlcData = KrakenRestApi.OhlcEntry;
global using KrakenTickerList = KrakenRestApi.TickerList;
