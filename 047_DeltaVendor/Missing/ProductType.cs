using System.Runtime.Serialization;
using TradingPlatform.BusinessLayer.Utils;

namespace DeltaVendor.Common;

/// <summary>The kind of an index (its "index_type").</summary>
internal enum ProductType
{
    Unknown,
    [EnumMember(Value = "spot_pair")] SpotPair,
    [EnumMember(Value = "fixed_interest_rate")] FixedInterestRate,
    [EnumMember(Value = "floating_interest_rate")] FloatingInterestRate,
}

internal static class ProductTypeConverter
{
    internal static ProductType Parse(string text)
        => Enum.GetValues<ProductType>().FirstOrDefault(v => v != ProductType.Unknown && v.GetEnumMember() == text);
}
