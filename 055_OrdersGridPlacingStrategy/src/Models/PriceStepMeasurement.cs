/*
 * Units for price offsets: ticks, or percent of the base price.
 */
namespace OrdersGridPlacingStrategy.Models
{
    enum PriceStepMeasurement
    {
        Ticks,
        Percentage
    }
}
