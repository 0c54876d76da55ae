/*
 * Tracks the open positions that affect one asset and turns them into a signed exposure amount and
 * a gross P/L sum for that asset. Positions are stored by UniqueId. RecalcAmount copies them out
 * under the lock and computes the totals from that copy, while RemovePosition recalculates at once
 * and reports whether the set is now empty.
 */
using System;
using System.Collections;
using TradingPlatform.BusinessLayer;

namespace CurrencyExposurePanel
{
    internal sealed class CurrencyExposureDataObject : IDisposable
    {
        public readonly Hashtable positions;
        private readonly object synchronizer;

        public Asset Currency { get; private set; }

        public double Amount { get; private set; }

        public double GrossPl { get; private set; }

        public CurrencyExposureDataObject(Asset currency)
        {
            this.positions = Hashtable.Synchronized(new Hashtable(10));
            this.synchronizer = new object();
            this.Currency = currency;
        }

        public void AddPosition(Position position)
        {
            lock (synchronizer)
            {
                // Keyed by UniqueId, so adding the same position again replaces it instead of
                // counting it twice.
                this.positions[position.UniqueId] = position;
            }
        }

        public bool RemovePosition(Position position)
        {
            lock (synchronizer)
            {
                this.positions.Remove(position.UniqueId);
            }

            RecalcAmount();
            // True means no positions remain, which the manager uses to drop this asset's row.
            return this.positions.Count == 0;
        }

        public void RecalcAmount()
        {
            double amount = 0.0;
            double grossPL = 0;

            Position[] curPos;
            lock (synchronizer)
            {
                // Snapshot taken under the lock so that the loop below can read position data
                // without holding it.
                curPos = new Position[this.positions.Count];
                this.positions.Values.CopyTo(curPos, 0);
            }

            foreach (var position in curPos)
            {
                var pos_symbol = position.Symbol;

                double positionAmount = 0;
                if (pos_symbol.Product == this.Currency)
                {
                    // Here the asset is the traded product: buys add and sells subtract quantity
                    // times lot size, so a buy of 2 with LotSize 100000 gives +200000.
                    positionAmount = (position.Side == Side.Buy ? 1 : -1) * position.Quantity * pos_symbol.LotSize;
                }
                else if (pos_symbol.QuotingCurrency == this.Currency)
                {
                    // Here the asset is the quoting currency: a buy pays it out, so the sign is
                    // the reverse of the product case.
                    double exposureQuantity = (position.Side == Side.Buy ? -1 : 1) * position.Quantity;

                    if (pos_symbol.QuotingType == SymbolQuotingType.QuotingByTicks)
                    {
                        exposureQuantity *= pos_symbol.LotSize;
                    }
                    else if (pos_symbol.QuotingType == SymbolQuotingType.QuotingByVariableTicks)
                    {
                        var variableTick = pos_symbol.FindVariableTick(position.OpenPrice);
                        exposureQuantity *= variableTick.TickCost / variableTick.TickSize;
                    }

                    // The quoting amount is the scaled quantity times the open price, so a buy of
                    // 1 quoted by ticks with LotSize 100000 at 1.1 gives -110000; gross P/L is
                    // summed only in this quoting-currency case.
                    positionAmount = exposureQuantity * position.OpenPrice;

                    if (position.GrossPnL != null)
                    {
                        grossPL += position.GrossPnL.Value;
                    }
                }

                amount += positionAmount;
            }

            this.GrossPl = grossPL;
            this.Amount = amount;
        }

        public void Dispose() => this.positions.Clear();

    }
}
