using System.ComponentModel;
using WooXVendor.Common;

namespace WooXVendor.API
{
    /// <summary>The price the PnL is taken at (setting of WooXVendor's metadata; texts from Common/Constants).</summary>
    internal enum WooXPnlBasisPriceType
    {
        [Description(Constants.LastPrice)]
        Last,
        [Description(Constants.MarkPrice)]
        Mark
    }

    /// <summary>The PnL percent formula (setting of WooXVendor's metadata).</summary>
    internal enum WooXPnlPercentCalculationType
    {
        ROE,
        PriceChange
    }

    /// <summary>A REST answer's result and error (WooXPagedResponse implements it).</summary>
    internal interface IWooXResponse<T>
    {
        T Result { get; }
        string Error { get; set; }
    }
}

namespace WooXVendor
{
    /// <summary>The enum texts the vendor's settings and requests use (the core's Utils extensions, where the part's files look for them).</summary>
    internal static class WooXEnumExtensions
    {
        internal static string GetDescription(this System.Enum value) => TradingPlatform.BusinessLayer.Utils.EnumExtensions.GetDescription(value);

        internal static string GetEnumMember(this System.Enum value) => TradingPlatform.BusinessLayer.Utils.EnumExtensions.GetEnumMember(value);
    }
}
