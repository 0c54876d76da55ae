/*
 * Decodes public market pushes from a Bybit stream into typed responses. The topic is the stream
 * name without its last dot-separated segment, and it selects trade, order book or ticker
 * deserialization. Order book and ticker payloads also get their Time from the envelope's ts
 * value.
 */
using BybitV5API.API;
using BybitV5API.API.Models;
using BybitV5API.API.Responses;
using BybitV5API.Utils;
using StreamConnectionManager.Models;
using System.Text.Json;

namespace BybitV5API.ConnectionManager.Adapters
{
    internal class BybitMarketStreamConnectionAdapter : BybitBaseStreamConnectionAdapter
    {
        public BybitMarketStreamConnectionAdapter(JsonSerializerOptions jsonSerializerOptions, bool allowBiteSerialization = true) : base(jsonSerializerOptions, allowBiteSerialization)
        {
        }

        protected override bool OnProcessTopicMessage(string stream, JsonDocument jsonDocument, out StreamMetadata streamMetadata, out object message)
        {
            streamMetadata = null;
            message = null;

            if (!TryParseStreamTopic(stream, out string topic))
                return false;

            // Name keeps the full stream name, including the symbol, while Topic holds only the
            // prefix used by the switch.
            streamMetadata = new StreamMetadata
            {
                Name = stream,
                Topic = topic
            };

            switch (streamMetadata.Topic)
            {
                case BybitMarketTopicType.TRADE:
                    message = JsonSerializer.Deserialize<BybitWebSocketMarketDataResponse<BybitRealtimeMarketTrade[]>>(jsonDocument, jsonSerializerOptions); 
                    break;
                case BybitMarketTopicType.ORDER_BOOK_1:
                case BybitMarketTopicType.ORDER_BOOK_50:
                case BybitMarketTopicType.ORDER_BOOK_100:
                case BybitMarketTopicType.ORDER_BOOK_200:
                    var orderBook = JsonSerializer.Deserialize<BybitWebSocketMarketDataResponse<BybitMarketOrderBook>>(jsonDocument, jsonSerializerOptions);
                    // The ts value is copied onto the order book itself so the book carries its
                    // push time; trades get no such assignment.
                    orderBook.Data.Time = orderBook.Timestamp.FromMillisecondsToUtcDateTime();
                    message = orderBook;
                    break;
                case BybitMarketTopicType.TIKERS:
                    var ticker = JsonSerializer.Deserialize<BybitWebSocketMarketDataResponse<BybitRealtimeTicker>>(jsonDocument, jsonSerializerOptions);
                    ticker.Data.Time = ticker.Timestamp.FromMillisecondsToUtcDateTime();
                    message = ticker;
                    break;
            }

            // An unmatched topic leaves message null and returns false even though streamMetadata
            // is already set; for example, "orderbook.50" alone yields the topic "orderbook",
            // which matches no case.
            return message != null;
        }
        /// <summary>
        /// For example, "orderbook.50.BTCUSDT" gives "orderbook.50" and "publicTrade.BTCUSDT" gives
        /// "publicTrade"; a name with no dot fails.
        /// </summary>
        private static bool TryParseStreamTopic(string stream, out string topic)
        {
            topic = null;

            int index = stream.LastIndexOf('.');

            if (index == -1)
                return false;

            topic = stream.Substring(0, index);

            return true;
        }
    }
}
