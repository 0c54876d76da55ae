namespace WooXVendor.API.Core
{
    /// <summary>The base of the API models (WooXAccountInfo); it adds nothing to them.</summary>
    internal abstract class WooXModelBase
    {
    }

    /// <summary>A model with a time (API/Models/WooXAlgoOrder names it; nothing reads a member through it).</summary>
    internal interface IWooXTimedItem
    {
    }
}

namespace WooXVendor.API
{
    /// <summary>The API models' timestamps as UTC times.</summary>
    internal static class WooXUtils
    {
        internal static System.DateTime? ToDateTime(double? timestamp) => TimeConverter.FromTimestamp(timestamp);

        /// <summary>A whole timestamp (the algo orders' timestamp and trigger time): Unix milliseconds; none gives none.</summary>
        internal static System.DateTime? ToDateTime(long? timestamp) => timestamp.HasValue ? TimeConverter.FromTimestamp(timestamp) : null;
    }
}
