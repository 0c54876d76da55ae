/*
 * Turns the data element of market-data frames into typed publications. The stream type reported
 * by the metadata provider chooses deserialization as a trade array, an order book or a ticker.
 * The snapshot flag passed in by the base adapter is copied onto the result. A type that matches
 * none of these leaves the result null, which the base adapter reports as no message.
 */
using System.Text.Json;
using QuaroTro.API.Infrastructure;
using QuaroTro.API.Models;
using TradingPlatform.BusinessLayer.Integration;
using 냂;

namespace 낤
{
    internal class MarketDataMessageAdapter : ExchangeMessageAdapter
    {
        private const string InfoType = "info";
        public MarketDataMessageAdapter(JsonSerializerOptions jsonSerializerOptions, IStreamMetadataProvider Brokerage) : base(jsonSerializerOptions, Brokerage)
        {
        }
        protected override void ParseData(ref JsonElement root, string type, bool isSnapshot, out object result)
        {
            result = null;
            if (type == a.n.냇())
            {
                var l2Level = JsonSerializer.Deserialize<PublicationData<QuavaBexTrade[]>>(root, jsonOptions);
                if (l2Level == null)
                    return;
                l2Level.IsSnapshot = isSnapshot;
                result = l2Level;
            }
            else if (type == a.n.넁())
            {
                var l1Level = JsonSerializer.Deserialize<PublicationData<QuavaBexOrderBook>>(root, jsonOptions);
                if (l1Level == null)
                    return;
                l1Level.IsSnapshot = isSnapshot;
                result = l1Level;
            }
            else if (type == a.n.냚())
            {
                // A ticker data element that has this property is skipped and yields no message.
                if (!root.TryGetProperty(a.n.낒낚(), out _))
                {
                    var executions = JsonSerializer.Deserialize<PublicationData<QuavaBexTicker>>(root, jsonOptions);
                    if (executions != null)
                    {
                        executions.IsSnapshot = isSnapshot;
                        result = executions;
                    }
                }
            }
        }
    }
}
