/*
 * Holds one open position's id, symbol, quantity, open time and open price. All five are set by
 * the constructor and cannot be assigned from outside the class.
 */
using System;

namespace LMAXVendor
{
    internal sealed class LmaxPosition
    {
        public string Id { get; private set; }

        public string Symbol { get; private set; }

        public double Qty { get; private set; }

        public DateTime OpenTime { get; private set; }

        public double OpenPrice { get; private set; }

        public LmaxPosition(string id, string symbol, double qty, DateTime openTime, double openPrice)
        {
            Id = id;
            Symbol = symbol;
            Qty = qty;
            OpenTime = openTime;
            OpenPrice = openPrice;
        }
    }
}
