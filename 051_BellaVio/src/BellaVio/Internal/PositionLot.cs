/*
 * Mutable record of one lot's price, quantity and side; PositionCalculator lowers Qty in place
 * while netting fills, and Clone returns a separate copy of all three values.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace BellaVio.Internal {
    internal class PositionLot : ICloneable {

        private double price;
        private double qty;
        private Side side;

        public double Price {

            get => price;
            set => price = value;
        }

        public double Qty {

            get => qty;
            set => qty = value;
        }

        public Side Side {

            get => side;
            set => side = value;
        }

        public object Clone() => new PositionLot() {

            Price = Price, Qty = Qty, Side = Side
        };
    }
}
