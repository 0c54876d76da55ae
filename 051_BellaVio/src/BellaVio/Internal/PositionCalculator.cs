/*
 * Keeps a position as a list of lots and derives net quantity, side and average price from them. A
 * fill on the current side, or any fill when no lots exist, appends a lot; an opposite-side fill
 * is netted against existing lots in list order, and Recalculate runs after every Add.
 * TryCalculateRealizedPnl values only a reducing fill, scaling its price difference from the
 * average by tick cost per tick size.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using 낭;
using BellaVio.Models;

namespace BellaVio.Internal {
    internal class PositionCalculator : IDisposable {

        private readonly IList<PositionLot> lots;
        private double averagePrice;
        private double quantity;
        private Side side;

        internal double AveragePrice {

            get => averagePrice;
            private set => averagePrice = value;
        }

        internal double Quantity {

            get => quantity;
            private set => quantity = value;
        }

        internal Side Side {

            get => side;
            private set => side = value;
        }

        public PositionCalculator() => lots = new List<PositionLot>();

        internal bool TryCalculateRealizedPnl(ValratecOrderUpdateModel orderEvent, 낭넃 definition, out double pnl) {

            pnl = 0;
            if (!orderEvent.FillPrice.HasValue || !orderEvent.FillQuantity.HasValue || !orderEvent.Side.HasValue) {

                return false;
            }
            // A fill on the position's own side adds to it, and with no lots there is nothing to
            // realize, so neither yields a P&L.
            if (낒.ConversionExtensions.ToSide(orderEvent.Side) == Side || lots.Count == 0) {

                return false;
            }
            VariableTick tick = 낒.ConversionExtensions.ToVariableTicks(definition).First();
            double tickValue = tick.TickCost / tick.TickSize;
            // Example: long at average 100.00, a sell of 2 at 100.50, tick size 0.25 and tick cost
            // 12.50 give tickValue 50 and pnl = 1 * 0.50 * 2 * 50 = 50.
            pnl = ((Side == Side.Buy ? 1 : -1) * (orderEvent.FillPrice.Value - AveragePrice) * orderEvent.FillQuantity.Value) * tickValue;
            return true;
        }

        internal void Clear() => lots.Clear();

        internal void Add(ValratecOrderUpdateModel orderEvent) => Add(orderEvent.FillPrice.Value, orderEvent.FillQuantity.Value, 낒.ConversionExtensions.ToSide(orderEvent.Side));

        /// <summary>
        /// A negative qty becomes a Sell of its absolute size; zero or positive becomes a Buy.
        /// </summary>
        internal void Add(double price, double qty, bool isInitial = false) => Add(price, Math.Abs(qty), qty >= 0 ? Side.Buy : Side.Sell, isInitial);

        internal void Add(double price, double qty, Side orderSide, bool isInitial = false) {

            if (lots.Count == 0 || Side == orderSide) {

                lots.Add(new PositionLot() {

                    Price = price,
                    Qty = qty,
                    Side = orderSide
                });
            } else {

                // Example: a Buy lot of 5 and a Sell of 3 leave the lot at 2 and stop. A lot
                // driven to zero or below is removed, its overshoot becomes the remaining
                // quantity, and the index steps back so the lot that shifted into its slot is
                // reduced next.
                double remaining = qty;
                for (int i = 0; i < lots.Count; i++) {

                    PositionLot lot = lots[i];
                    if (lot.Side != orderSide) {

                        lot.Qty -= remaining;
                        if (!(lot.Qty <= 0)) {

                            break;
                        }
                        lots.Remove(lot);
                        remaining = Math.Abs(lot.Qty);
                        if (remaining > 0) {

                            i--;
                        }
                    }
                }
                // Only when every lot is consumed and quantity is left over does the position
                // flip, with a new lot at the fill price.
                if (remaining > 0 && lots.Count == 0) {

                    lots.Add(new PositionLot() {

                        Price = price,
                        Qty = remaining,
                        Side = orderSide
                    });
                }
            }
            Recalculate();
        }

        public void Dispose() => Clear();

        private void Recalculate(bool updateQuantity = true, bool updateAveragePrice = true) {

            if (updateQuantity || updateAveragePrice) {

                // Buy lots count positive, others negative; the absolute sum is the quantity, and
                // a net of zero is reported as Buy.
                double signedQuantity = lots.Sum(a => {

                    if (a.Side != Side.Buy) {

                        return -a.Qty;
                    }
                    return a.Qty;
                });
                Quantity = Math.Abs(signedQuantity);
                Side = signedQuantity >= 0 ? Side.Buy : Side.Sell;
            }
            if (updateAveragePrice) {

                // Quantity-weighted lot price, e.g. lots 2@100 and 1@103 give 303 / 3 = 101.
                AveragePrice = lots.Sum(a => a.Price * a.Qty) / Quantity;
            }
        }
    }
}
