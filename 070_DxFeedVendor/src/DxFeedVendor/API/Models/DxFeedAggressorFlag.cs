/*
 * Side that initiated a trade; Unknown is first, so it is the enum's default value.
 */
namespace DxFeedVendor.API.Models
{
    enum DxFeedAggressorFlag
    {
        Unknown,
        Buy,
        Sell
    }
}
