using System.Runtime.Serialization;

namespace WooXVendor
{
    /// <summary>The kline types of the exchange's history (the request's type parameter is the member's EnumMember).</summary>
    internal enum WooXCandlePeriod
    {
        [EnumMember(Value = "1m")] Minute1,
        [EnumMember(Value = "5m")] Minute5,
        [EnumMember(Value = "15m")] Minute15,
        [EnumMember(Value = "30m")] Minute30,
        [EnumMember(Value = "1h")] Hour1,
        [EnumMember(Value = "4h")] Hour4,
        [EnumMember(Value = "12h")] Hour12,
        [EnumMember(Value = "1d")] Day1,
        [EnumMember(Value = "1w")] Week1,
        [EnumMember(Value = "1mon")] Month1
    }
}
