// Missing from the part: the market-data source that the demo vendor (DXFeedSimulatedVendor) owns and hands to the
// trading simulator. Its callers use only what the real-data vendor has (Connect, Ping, option series, strikes,
// futures contracts, volume analysis, NewMessage), so it is the real-data vendor.
namespace DxFeedVendor.Internal
{
    internal class DxFeedSourceVendor : DxFeedRealVendor
    {
    }
}
