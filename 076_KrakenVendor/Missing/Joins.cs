// The part names several of its own types under more than one name: the vendor (KrakenVendor.cs), the JSON converters
// (src/KrakenAPI/Converters.cs) and the REST models (src/_/__.cs, namespace 냬) each use their own. These aliases point
// every name at the one type that holds what the callers use (the fullest copy); no type is written twice.
global using KrakenAPI;
global using 냬;
global using KrakenVendor.Common;

// The vendor's names.
global using SymbolSubscription = KrakenVendor.SubscriptionCounter;
global using KrakenAsset = 냬.AssetInfo;
global using KrakenAssetPair = 냬.AssetPairInfo;
global using KrakenTicker = 냬.SpreadEntry;            // one row of recent bid/ask (time, bid, ask)
global using KrakenTickers = 냬.SpreadResult;
global using KrakenTrades = KrakenAPI.KrakenTradeResponse;
global using KrakenOhlc = 냬.OhlcResult;
global using KrakenOhlcBar = 냬.OhlcEntry;
global using KrakenOrderBookResult = 냬.OrderBookResult;
global using KrakenOrderBook = 냬.OrderBook;
global using KrakenTimestampedItem = KrakenVendor.Common.ITimestamped;

// The JSON side's names (KrakenAPI).
global using KrakenDataObject = KrakenVendor.Common.ITimestamped;
global using KrakenOrderSide = KrakenVendor.Common.OrderSideKind;
global using KrakenDepthResponse = 냬.OrderBookResult;
global using KrakenDepth = 냬.OrderBook;
global using KrakenDepthData = 냬.OrderBookEntry;
global using KrakenValuePairList = 냬.FeeSchedule;
global using KrakenSpreadResponse = 냬.SpreadResult;
global using KrakenSpreadData = 냬.SpreadEntry;
global using KrakenOhlcResponse = 냬.OhlcResult;
global using KrakenOhlcData = 냬.OhlcEntry;
global using KrakenTickerList = 냬.TickerList;

// The REST models' names (냬): row base and the converters named on the model classes.
global using 냬냭 = KrakenVendor.Common.ITimestamped;
global using 냬냮 = KrakenAPI.KrakenTradeResponse;
global using 냬냴 = KrakenAPI.KrakenDepthResponseConverter;
global using 냬냖 = KrakenAPI.KrakenValuePairListConverter;
global using 냬냄 = KrakenAPI.KrakenOhlcResponseConverter;
global using 냬냋 = KrakenAPI.KrakenSpreadResponseConverter;
global using 냬낟 = KrakenAPI.KrakenTickerListConverter;
