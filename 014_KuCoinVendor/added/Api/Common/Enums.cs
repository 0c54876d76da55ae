namespace KuCoinVendor.Api.Common
{
    using System.Runtime.Serialization;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Converters;

    /// <summary>The side field of the exchange's order and fill messages.</summary>
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum OrderSide
    {
        [EnumMember(Value = "buy")]
        Buy = 0,
        [EnumMember(Value = "sell")]
        Sell = 1,
    }

    /// <summary>The orderType field of the order-change message.</summary>
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum OrderType
    {
        [EnumMember(Value = "market")]
        Market = 0,
        [EnumMember(Value = "limit")]
        Limit = 1,
    }

    /// <summary>The type field of the order-change message: what happened to the order.</summary>
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum OrderChangeType
    {
        [EnumMember(Value = "open")]
        Open = 0,
        [EnumMember(Value = "match")]
        Match = 1,
        [EnumMember(Value = "filled")]
        Filled = 2,
        [EnumMember(Value = "canceled")]
        Canceled = 3,
        [EnumMember(Value = "update")]
        Update = 4,
    }
}
