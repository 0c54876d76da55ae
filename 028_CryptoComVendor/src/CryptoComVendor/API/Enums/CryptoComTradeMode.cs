/*
 * Spot or margin mode; with no EnumMember attributes, StringEnumConverter writes the member names
 * Spot and Margin as they stand.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Reflection;

namespace CryptoComVendor.API.Enums
{
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum CryptoComTradeMode
    {
        Spot = 0,
        Margin = 1,
    }
}
