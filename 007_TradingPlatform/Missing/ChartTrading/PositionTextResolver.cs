// Chart trading overlay: the text the SL/TP tool (PositionTextResolver.GetValue) and the order
// controller (냣.냣냓.낿, the same call) show for the P/L at a target price when the core computes none: the distance in
// ticks between the open and the close price, in the side's favour, times the tick's cost and the quantity, formatted
// as an amount of the symbol's quoting asset when it has one. Absent from the repository; written from the calls.
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class PositionTextResolver
    {
        public static string GetValue(Symbol symbol, Side side, double openPrice, double closePrice, double quantity)
        {
            if (symbol == null || double.IsNaN(openPrice) || double.IsNaN(closePrice) || double.IsNaN(quantity))
                return string.Empty;
            double ticks = symbol.CalculateTicks(openPrice, closePrice);
            if (side != Side.Buy)
                ticks = -ticks;
            double tickCost = symbol.GetTickCost(openPrice);
            if (double.IsNaN(tickCost) || tickCost == 0)
                tickCost = symbol.TickSize;
            double value = ticks * tickCost * quantity;
            return symbol.QuotingCurrency != null ? symbol.QuotingCurrency.FormatPrice(value) : symbol.FormatPrice(value);
        }
    }
}
