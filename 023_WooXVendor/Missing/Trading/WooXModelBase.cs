namespace WooXVendor.API.Core
{
    /// <summary>The base of the API models (WooXAccountInfo); it adds nothing to them.</summary>
    internal abstract class WooXModelBase
    {
    }
}

namespace WooXVendor.API
{
    /// <summary>The API models' fractional timestamps (Unix seconds with their fraction) as UTC times.</summary>
    internal static class WooXUtils
    {
        internal static System.DateTime? ToDateTime(double? timestamp) => TimeConverter.FromTimestamp(timestamp);
    }
}
