/*
 * Message kinds that StringEnumConverter writes and reads as their EnumMember text; "level2" and
 * "snapshot" map to separate members. CoinbaseSide has no converter, so default serialization
 * writes it as 0 or 1.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Runtime.Serialization;

namespace CoinbaseProVendor.Models
{
    [JsonConverter(typeof(StringEnumConverter))]
    enum CoinbaseMessageType
    {
        [EnumMember(Value = "subscriptions")]
        SubscriptionsUpdate,
        [EnumMember(Value = "level2")]
        Level2Snapshot,
        [EnumMember(Value = "snapshot")]
        Level2SnapshotNew,
        [EnumMember(Value = "l2update")]
        Level2ChangeMessage,
        [EnumMember(Value = "ticker")]
        Ticker
    }

    enum CoinbaseSide
    {
        Buy,
        Sell
    }
}
