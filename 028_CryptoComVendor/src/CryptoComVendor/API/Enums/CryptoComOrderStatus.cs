/*
 * Order lifecycle states, read and written as JSON strings by Newtonsoft's StringEnumConverter,
 * which uses each EnumMember value instead of the numeric value.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Reflection;
using System.Runtime.Serialization;

namespace CryptoComVendor.API.Enums
{
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum CryptoComOrderStatus
    {
        [EnumMember(Value = "NEW")]
        New = 0,
        [EnumMember(Value = "PENDING")]
        Pending = 1,
        [EnumMember(Value = "REJECTED")]
        Rejected = 2,
        [EnumMember(Value = "ACTIVE")]
        Active = 3,
        /// <summary>
        /// The member is spelled Cancelled, but the JSON string is the single-L CANCELED given
        /// here, whatever the member name says.
        /// </summary>
        [EnumMember(Value = "CANCELED")]
        Cancelled = 4,
        [EnumMember(Value = "FILLED")]
        Filled = 5,
        [EnumMember(Value = "EXPIRED")]
        Expired = 6,
    }
}
