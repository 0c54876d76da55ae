namespace WooXVendor.API.Core
{
    /// <summary>The base of the API models (WooXAccountInfo); it adds nothing to them.</summary>
    internal abstract class WooXModelBase
    {
    }
}
