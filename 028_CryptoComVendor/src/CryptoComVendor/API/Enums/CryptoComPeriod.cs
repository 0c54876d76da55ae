/*
 * Candle intervals, converted to and from JSON strings by StringEnumConverter using each member's
 * EnumMember value.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Reflection;
using System.Runtime.Serialization;

namespace CryptoComVendor.API.Enums
{
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum CryptoComPeriod
    {
        [EnumMember(Value = "1m")]
        Min1 = 0,
        [EnumMember(Value = "5m")]
        Min5 = 1,
        [EnumMember(Value = "15m")]
        Min15 = 2,
        [EnumMember(Value = "30m")]
        Min30 = 3,
        [EnumMember(Value = "1h")]
        Hour1 = 4,
        [EnumMember(Value = "4h")]
        Hour4 = 5,
        [EnumMember(Value = "6h")]
        Hour6 = 6,
        [EnumMember(Value = "12h")]
        Hour12 = 7,
        [EnumMember(Value = "1D")]
        Day1 = 8,
        [EnumMember(Value = "7D")]
        Day7 = 9,
        [EnumMember(Value = "14D")]
        Day14 = 10,
        /// <summary>
        /// Case matters in these strings: 1M here is one month while 1m above is one minute, and
        /// the day intervals use an upper-case D.
        /// </summary>
        [EnumMember(Value = "1M")]
        Month1 = 11,
    }
}
