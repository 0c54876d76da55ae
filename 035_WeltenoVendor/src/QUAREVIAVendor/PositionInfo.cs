/*
 * Holds a position's average open price, quantity and side, with no logic.
 */
using TradingPlatform.BusinessLayer;

namespace QUAREVIAVendor
{
    public class PositionInfo
    {
        public double AverageOpenPrice { get; set; }
        public double Quantity { get; set; }
        public Side Side { get; set; }
    }
}
