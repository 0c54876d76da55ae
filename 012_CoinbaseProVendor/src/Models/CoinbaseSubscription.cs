/*
 * Subscribe and unsubscribe serialize as their lowercase EnumMember text. CoinbaseChannel has no
 * converter, so by default it serializes as its number.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Runtime.Serialization;

namespace CoinbaseProVendor.Models
{
    [JsonConverter(typeof(StringEnumConverter))]
    enum CoinbaseSubscriptionType
    {
        [EnumMember(Value = "subscribe")]
        Subscribe,
        [EnumMember(Value = "unsubscribe")]
        Unsubscribe
    }

    enum CoinbaseChannel
    {
        Level2,
        Ticker,
        Matches
    }
}
