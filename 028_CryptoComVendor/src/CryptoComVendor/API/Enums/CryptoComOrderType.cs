/*
 * Order kinds, exchanged as JSON strings through StringEnumConverter; each member serializes to
 * its EnumMember value, so StopLimit becomes STOP_LIMIT, and incoming JSON is matched against
 * those same strings.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Reflection;
using System.Runtime.Serialization;

namespace CryptoComVendor.API.Enums
{
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum CryptoComOrderType
    {
        [EnumMember(Value = "MARKET")]
        Market = 0,
        [EnumMember(Value = "LIMIT")]
        Limit = 1,
        [EnumMember(Value = "STOP_LOSS")]
        StopLoss = 2,
        [EnumMember(Value = "STOP_LIMIT")]
        StopLimit = 3,
        [EnumMember(Value = "TAKE_PROFIT")]
        TakeProfit = 4,
        [EnumMember(Value = "TAKE_PROFIT_LIMIT")]
        TakeProfitLimit = 5,
    }
}
