/*
 * Order and trade direction, written to JSON as the strings BUY and SELL through
 * StringEnumConverter.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Reflection;
using System.Runtime.Serialization;

namespace CryptoComVendor.API.Enums
{
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum CryptoComSide
    {
        [EnumMember(Value = "BUY")]
        Buy = 0,
        [EnumMember(Value = "SELL")]
        Sell = 1,
    }
}
