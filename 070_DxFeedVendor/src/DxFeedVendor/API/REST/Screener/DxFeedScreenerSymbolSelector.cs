/*
 * Selector that serializes with select set to "symbol".
 */
namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerSymbolSelector : DxFeedScreenerSelector
    {
        public DxFeedScreenerSymbolSelector()
        {
            this.Select = "symbol";
        }
    }
}
