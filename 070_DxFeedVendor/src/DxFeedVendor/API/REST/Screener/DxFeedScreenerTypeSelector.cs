/*
 * Selector that serializes with select set to "type".
 */
namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerTypeSelector : DxFeedScreenerSelector
    {
        public DxFeedScreenerTypeSelector()
        {
            this.Select = "type";
        }
    }
}
