/*
 * Builds the key for a level-2 book entry from symbol, price and side. For example, symbol
 * BTC-USD, price 100.5 and Bid give "BTC-USD-100.5-" followed by the Constants.CR_BID value.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Buffers;
using System.Reflection.Metadata;
using System.Runtime.CompilerServices;
using System.Text.Json;
using System.Text.Json.Nodes;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WebSocket4Net;

namespace CoinbaseProVendor
{
    public class Utils
    {
        public static string GetLevel2Id(QuotePriceType type, string symbolId, double price)
        {
            string typeId = type == QuotePriceType.Bid ? Constants.CR_BID : Constants.CR_ASK;
            return $"{symbolId}-{price}-{typeId}";
        }
    }
}
