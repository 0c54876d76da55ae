// The fee a trade costs (not in the repository; written from FeeCalculator, which implements it, and the position
// keepers, which call it). Fees are negative numbers, added to a balance change.
using TradingPlatform.BusinessLayer;

namespace TradingEmulator.EmulatorApi
{
    internal interface IFeeCalculator
    {
        double CalculateFee(double quantity, PositionImpactType impactType, double price);
    }
}
