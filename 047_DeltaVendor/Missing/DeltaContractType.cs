using System.Runtime.Serialization;

namespace DeltaVendor.API.Common;

/// <summary>The exchange's contract types (wire names in EnumMember).</summary>
internal enum DeltaContractType
{
    [EnumMember(Value = "perpetual_futures")] PerpetualFutures,
    [EnumMember(Value = "futures")] Futures,
    [EnumMember(Value = "call_options")] CallOptions,
    [EnumMember(Value = "put_options")] PutOptions,
    [EnumMember(Value = "move_options")] MoveOptions,
    [EnumMember(Value = "spreads")] Spreads,
    [EnumMember(Value = "interest_rate_swaps")] InterestRateSwaps,
    [EnumMember(Value = "spot")] Spot,
    [EnumMember(Value = "turbo_call_options")] TurboCallOptions,
    [EnumMember(Value = "turbo_put_options")] TurboPutOptions,
    [EnumMember(Value = "options_combos")] OptionsCombos,
    Unknown,
}
