// Chart trading overlay: 너.TickOffsets, the tick-offset helper the order tool OrderTradingToolView and its controller
// (OrderTradingObjectControl) call and no file defines; written from their calls: CountTicks counts the ticks between a price
// and that price moved by a difference (a count, its sign left to the caller), MovePrice moves a price by a signed number of
// ticks; both through the symbol's own tick arithmetic (variable ticks included).
using System;
using TradingPlatform.BusinessLayer;

namespace 너
{
    internal static class TickOffsets
    {
        /// <summary>Ticks between <paramref name="price"/> and <paramref name="price"/> + <paramref name="difference"/>
        /// (unsigned); <paramref name="round"/> rounds the count to whole ticks.</summary>
        public static decimal CountTicks(Symbol symbol, double price, decimal difference, bool round, double tickSize = double.NaN)
        {
            double to = (double)((decimal)price + difference);
            double ticks;
            if (!double.IsNaN(tickSize) && tickSize > 0)
                ticks = (to - price) / tickSize;
            else if (symbol != null)
                ticks = symbol.CalculateTicks(price, to);
            else
                return 0;
            ticks = Math.Abs(ticks);
            if (double.IsNaN(ticks) || double.IsInfinity(ticks))
                return 0;
            return round ? Math.Round((decimal)ticks) : (decimal)ticks;
        }

        /// <summary><paramref name="price"/> moved by <paramref name="ticks"/> ticks (negative: down).</summary>
        public static decimal MovePrice(Symbol symbol, double price, decimal ticks, bool round)
        {
            if (symbol == null)
                return (decimal)price;
            double result = symbol.CalculatePrice(price, (double)ticks);
            if (round)
                result = symbol.RoundPriceToTickSize(result);
            return (decimal)result;
        }
    }
}
