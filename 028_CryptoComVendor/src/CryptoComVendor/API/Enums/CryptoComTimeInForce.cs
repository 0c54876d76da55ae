/*
 * How long an order stays working, serialized by StringEnumConverter to the spelled-out EnumMember
 * strings rather than the short member names.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Reflection;
using System.Runtime.Serialization;

namespace CryptoComVendor.API.Enums
{
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum CryptoComTimeInForce
    {
        [EnumMember(Value = "GOOD_TILL_CANCEL")]
        GTC = 0,
        [EnumMember(Value = "FILL_OR_KILL")]
        FOK = 1,
        [EnumMember(Value = "IMMEDIATE_OR_CANCEL")]
        IOC = 2,
    }
}
