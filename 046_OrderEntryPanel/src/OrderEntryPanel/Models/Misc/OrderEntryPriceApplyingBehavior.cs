/*
 * How order entry applies a price: market price, or model price the first time.
 */
namespace OrderEntryPanel.Models.Misc;

internal enum OrderEntryPriceApplyingBehavior
{
    MarketPrice,
    ModelPriceFirstTime
}
