using System.Runtime.Serialization;

namespace 냶;

/// <summary>Candle resolutions of the exchange; each value is the bar's length in minutes, the member its wire name.</summary>
internal enum DeltaResolution
{
    None = 0,
    [EnumMember(Value = "1m")] OneMinute = 1,
    [EnumMember(Value = "3m")] ThreeMinutes = 3,
    [EnumMember(Value = "5m")] FiveMinutes = 5,
    [EnumMember(Value = "15m")] FifteenMinutes = 15,
    [EnumMember(Value = "30m")] ThirtyMinutes = 30,
    [EnumMember(Value = "1h")] OneHour = 60,
    [EnumMember(Value = "2h")] TwoHours = 120,
    [EnumMember(Value = "4h")] FourHours = 240,
    [EnumMember(Value = "6h")] SixHours = 360,
    [EnumMember(Value = "1d")] OneDay = 1440,
    [EnumMember(Value = "1w")] OneWeek = 10080,
}
