using System.Runtime.Serialization;

namespace DeltaVendor.API.Common;

/// <summary>How a product's notional is counted (wire names in EnumMember).</summary>
internal enum DeltaNotionalType
{
    Unknown,
    [EnumMember(Value = "vanilla")] Vanilla,
    [EnumMember(Value = "inverse")] Inverse,
}

/// <summary>A product's listing state.</summary>
internal enum DeltaProductState
{
    Unknown,
    [EnumMember(Value = "live")] Live,
    [EnumMember(Value = "expired")] Expired,
    [EnumMember(Value = "upcoming")] Upcoming,
}

/// <summary>A product's trading status.</summary>
internal enum DeltaTradingStatus
{
    Unknown,
    [EnumMember(Value = "operational")] Operational,
    [EnumMember(Value = "disrupted_cancel_only")] DisruptedCancelOnly,
    [EnumMember(Value = "disrupted_post_only")] DisruptedPostOnly,
}

/// <summary>The side of a user's fill.</summary>
internal enum DeltaOrderSide
{
    Unknown,
    [EnumMember(Value = "buy")] Buy,
    [EnumMember(Value = "sell")] Sell,
}
