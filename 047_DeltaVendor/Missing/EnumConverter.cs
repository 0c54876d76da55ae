using TradingPlatform.BusinessLayer.Utils;

namespace DeltaVendor.API.Common;

/// <summary>Reads the product and fill fields from the exchange's texts (their EnumMember names); unknown texts give Unknown.</summary>
internal static class EnumConverter
{
    internal static DeltaContractType ToContractType(string text) => Parse(text, DeltaContractType.Unknown);

    internal static DeltaNotionalType ToNotionalType(string text) => Parse(text, DeltaNotionalType.Unknown);

    internal static DeltaProductState ToProductState(string text) => Parse(text, DeltaProductState.Unknown);

    internal static DeltaTradingStatus ToTradingStatus(string text) => Parse(text, DeltaTradingStatus.Unknown);

    internal static DeltaOrderSide ToOrderSide(string text) => Parse(text, DeltaOrderSide.Unknown);

    private static T Parse<T>(string text, T unknown) where T : struct, Enum
    {
        foreach (var value in Enum.GetValues<T>())
            if (!value.Equals(unknown) && value.GetEnumMember() == text)
                return value;
        return unknown;
    }
}
