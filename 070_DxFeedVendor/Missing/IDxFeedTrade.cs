// Missing from the part: the trade view of a history record that DxFeedCandlePriceLevel implements (written from it).
namespace DxFeedVendor.API
{
    internal interface IDxFeedTrade
    {
        DateTime Time { get; }
        double Price { get; }
        double Size { get; }
        DxFeedAggressorFlag AggressorFlag { get; }
        bool IsValidTrade { get; }
    }
}
