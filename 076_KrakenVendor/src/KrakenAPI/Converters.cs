/*
 * Custom Json.NET converters that turn Kraken's array-based REST payloads into the typed response
 * objects of this namespace. Each converter loads the incoming JSON into a token tree, reads the
 * pair name and the positional array fields by index, and builds the result object. Writing is
 * turned off on every converter, so serialization only runs one way. Response types pick their
 * converter through a JsonConverter attribute, as KrakenTradeResponse does.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace KrakenAPI
{
    /// <summary>
    /// Reads an order book whose root holds one property named after the asset pair; that
    /// property's value holds bid and ask arrays of [price, volume, timestamp] entries.
    /// </summary>
    internal class KrakenDepthResponseConverter : JsonConverter
    {
        /// <summary>
        /// With CanWrite false, Json.NET does not call WriteJson and serializes these types with
        /// its default logic.
        /// </summary>
        public override bool CanWrite => false;
        
        /// <summary>
        /// Accepts any type, so the converter applies to whatever type it is attached to.
        /// </summary>
        public override bool CanConvert(Type objectType) => true;

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            KrakenDepthResponse depths = new KrakenDepthResponse();
            List<KrakenDepthData> bids = new List<KrakenDepthData>();
            List<KrakenDepthData> asks = new List<KrakenDepthData>();
            // The whole value is loaded first so properties can be reached by position and key
            // instead of by streaming tokens.
            var jsonObject = serializer.Deserialize<JContainer>(reader);

            // The pair name must be the first property of the root; its value is read next through
            // First.First.
            depths.AssetPair = (((JToken)jsonObject).First as JProperty).Name;
            
            // Entries are positional: index 0 is price, 1 is volume and 2 is an integer timestamp;
            // an entry shorter than three elements throws.
            foreach (var bid in ((JToken)jsonObject).First.First[SignalCoreKrakenApi.BidsKey])
            {
                bids.Add(new KrakenDepthData
                {
                    Price = bid[0].Value<decimal>(),
                    Volume = bid[1].Value<decimal>(),
                    Timestamp = bid[2].Value<int>()
                });
            }
            
            foreach (var ask in ((JToken)jsonObject).First.First[SignalCoreKrakenApi.AsksKey])
            {
                asks.Add(new KrakenDepthData
                {
                    Price = ask[0].Value<decimal>(),
                    Volume = ask[1].Value<decimal>(),
                    Timestamp = ask[2].Value<int>()
                });
            }
            // Bids and asks keep the order in which they appear in the payload; nothing is sorted
            // here.
            depths.Data = new KrakenDepth
            {
                Bids = bids.ToArray(),
                Asks = asks.ToArray()
            };
            return depths;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            
        }
    }
    
    /// <summary>
    /// Reads an array of two-element numeric arrays into pairs of doubles.
    /// </summary>
    internal class KrakenValuePairListConverter : JsonConverter
    {
        public override bool CanWrite => false;
        
        public override bool CanConvert(Type objectType) => true;
        
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            KrakenValuePairList pairs = new KrakenValuePairList();

            foreach (var token in serializer.Deserialize<JContainer>(reader))
            {
                // The cast sits outside the try, so an entry that is not an array still throws and
                // stops the whole read.
                JArray pair = (JArray)token;
                // An entry whose two values cannot be read as doubles is dropped without notice.
                // For example, [1.5, 2] is added, but ["x", 2] or a one-element [1.5] is skipped.
                try
                {
                    double first = pair[0].Value<double>();
                    double second = pair[1].Value<double>();
                    pairs.Add(first, second);
                }
                catch
                {
                }
            }
            return pairs;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            
        }
    }
    
    /// <summary>
    /// Reads a spread history: the pair's property holds [time, bid, ask] entries, and the root
    /// also carries a separate last-id field.
    /// </summary>
    internal class KrakenSpreadResponseConverter : JsonConverter
    {
        public override bool CanWrite => false;
        
        public override bool CanConvert(Type objectType) => true;
        
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            KrakenSpreadResponse spreads = new KrakenSpreadResponse();
            List<KrakenSpreadData> data = new List<KrakenSpreadData>();
            var jsonObject = serializer.Deserialize<JContainer>(reader);

            spreads.AssetPair = (((JToken)jsonObject).First as JProperty).Name;
            
            // Only the pair property is walked, so it must come before the last-id field in the
            // root object.
            foreach (var spreadData in ((JToken)jsonObject).First.First)
            {
                data.Add(new KrakenSpreadData
                {
                    Timestamp = spreadData[0].Value<int>(),
                    Bid = spreadData[1].Value<decimal>(),
                    Ask = spreadData[2].Value<decimal>()
                });
            }
            spreads.Data = data.ToArray();
            // The last id is read from the root object, not from inside the pair's property.
            spreads.LastId = ((JToken)jsonObject)[SignalCoreKrakenApi.LastKeyFieldName].Value<long>();
            return spreads;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            
        }
    }
    
    /// <summary>
    /// Reads OHLC candles. Each entry has eight positional values: time, open, high, low, close,
    /// vwap, volume and trade count.
    /// </summary>
    internal class KrakenOhlcResponseConverter : JsonConverter
    {
        public override bool CanWrite => false;
        
        public override bool CanConvert(Type objectType) => true;
        
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            KrakenOhlcResponse ohlc = new KrakenOhlcResponse();
            List<KrakenOhlcData> data = new List<KrakenOhlcData>();
            var jsonObject = serializer.Deserialize<JContainer>(reader);

            ohlc.AssetPair = (((JToken)jsonObject).First as JProperty).Name;
            
            // An entry with fewer than eight elements throws, which fails the whole response.
            foreach (var ohlcData in ((JToken)jsonObject).First.First)
            {
                data.Add(new KrakenOhlcData
                {
                    Timestamp = ohlcData[0].Value<int>(),
                    Open = ohlcData[1].Value<decimal>(),
                    High = ohlcData[2].Value<decimal>(),
                    Low = ohlcData[3].Value<decimal>(),
                    Close = ohlcData[4].Value<decimal>(),
                    Vwap = ohlcData[5].Value<decimal>(),
                    Volume = ohlcData[6].Value<decimal>(),
                    Count = ohlcData[7].Value<int>()
                });
            }
            ohlc.Data = data.ToArray();
            ohlc.LastId = ((JToken)jsonObject)[SignalCoreKrakenApi.LastKeyFieldName].Value<long>();
            return ohlc;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            
        }
    }
    
    /// <summary>
    /// Reads tickers for several pairs at once. Every root property is treated as a pair whose
    /// value is an object of short arrays.
    /// </summary>
    internal class KrakenTickerListConverter : JsonConverter
    {
        public override bool CanWrite => false;
        
        public override bool CanConvert(Type objectType) => true;
        
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            KrakenTickerList tickers = new KrakenTickerList();

            // Every root property is cast to JProperty and becomes one ticker, so the root must
            // hold only pair entries.
            foreach (JProperty property in serializer.Deserialize<JContainer>(reader))
            {
                TickerInfo ticker = new TickerInfo
                {
                    AssetPair = property.Name,
                    AskPrice = property.First[SignalCoreKrakenApi.TickerAskKey][0].Value<decimal>(),
                    AskWholeLotVolume = property.First[SignalCoreKrakenApi.TickerAskKey][1].Value<decimal>(),
                    AskLotVolume = property.First[SignalCoreKrakenApi.TickerAskKey][2].Value<decimal>(),
                    BidPrice = property.First[SignalCoreKrakenApi.TickerBidKey][0].Value<decimal>(),
                    BidWholeLotVolume = property.First[SignalCoreKrakenApi.TickerBidKey][1].Value<decimal>(),
                    BidLotVolume = property.First[SignalCoreKrakenApi.TickerBidKey][2].Value<decimal>(),
                    LastPrice = property.First[SignalCoreKrakenApi.TickerLastTradeKey][0].Value<decimal>(),
                    LastLotVolume = property.First[SignalCoreKrakenApi.TickerLastTradeKey][1].Value<decimal>(),
                    TodayVolume = property.First[SignalCoreKrakenApi.TickerVolumeKey][0].Value<decimal>(),
                    H24Volume = property.First[SignalCoreKrakenApi.TickerVolumeKey][1].Value<decimal>(),
                    TodayVolumeWeightedAveragePrice = property.First[SignalCoreKrakenApi.TickerVwapKey][0].Value<decimal>(),
                    H24VolumeWeightedAveragePrice = property.First[SignalCoreKrakenApi.TickerVwapKey][1].Value<decimal>(),
                    TodayTrades = property.First[SignalCoreKrakenApi.TickerTradesKey][0].Value<int>(),
                    H24Trades = property.First[SignalCoreKrakenApi.TickerTradesKey][1].Value<int>(),
                    TodayLow = property.First[SignalCoreKrakenApi.TickerLowKey][0].Value<decimal>(),
                    H24Low = property.First[SignalCoreKrakenApi.TickerLowKey][1].Value<decimal>(),
                    TodayHigh = property.First[SignalCoreKrakenApi.TickerHighKey][0].Value<decimal>(),
                    H24High = property.First[SignalCoreKrakenApi.TickerHighKey][1].Value<decimal>(),
                    TodayOpen = property.First[SignalCoreKrakenApi.TickerOpenKey].Value<decimal>()
                };
                tickers.Add(ticker);
            }
            return tickers;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            
        }
    }
    
    /// <summary>
    /// Reads recent trades. Each entry holds price, volume, time, side, order type and a free-form
    /// text field.
    /// </summary>
    internal class KrakenTradeResponseConverter : JsonConverter
    {
        public override bool CanWrite => false;

        public override bool CanConvert(Type objectType) => true;

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            KrakenTradeResponse trades = new KrakenTradeResponse();
            List<KrakenTrade> data = new List<KrakenTrade>();
            var jsonObject = serializer.Deserialize<JContainer>(reader);

            trades.AssetPair = (((JToken)jsonObject).First as JProperty).Name;

            foreach (var trade in ((JToken)jsonObject).First.First)
            {
                data.Add(new KrakenTrade
                {
                    Price = trade[0].Value<decimal>(),
                    Volume = trade[1].Value<decimal>(),
                    Timestamp = trade[2].Value<decimal>(),
                    Side = trade[3].Value<string>() == SignalCoreKrakenApi.OrderSideBuyKeyFieldValue ?
                        KrakenOrderSide.Buy :
                        KrakenOrderSide.Sell,
                    OrderType = trade[4].Value<string>() == SignalCoreKrakenApi.OrderTypeMarketKeyFieldValue ?
                        KrakenOrderType.Market :
                        KrakenOrderType.Limit,
                    Miscellaneous = trade[5].Value<string>(),
                });
            }
            trades.Data = data.ToArray();
            // As in the spread and OHLC readers, the last id comes from the root object and the
            // pair property must come first.
            trades.LastId = ((JToken)jsonObject)[SignalCoreKrakenApi.LastKeyFieldName].Value<long>();
            return trades;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {

        }
    }
}
