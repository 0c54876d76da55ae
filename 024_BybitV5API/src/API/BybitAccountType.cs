using System.Reflection;
using System.Runtime.Serialization;
using System.Text.Json.Serialization;

namespace BybitV5API.API
{
    /// <summary>
    /// Wallet (account) type of the wallet-balance request and the wallet stream.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitAccountType
    {
        /// <summary>
        /// Spot wallet of a classic account
        /// </summary>
        [EnumMember(Value = "SPOT")]
        SPOT,
        /// <summary>
        /// Unified trading account
        /// </summary>
        [EnumMember(Value = "UNIFIED")]
        UNIFIED,
        /// <summary>
        /// Derivatives wallet that holds inverse contracts (the exchange calls it CONTRACT)
        /// </summary>
        [EnumMember(Value = "CONTRACT")]
        INVERSE
    }
}
