/*
 * Holds which market-data streams are requested for one instrument: level 1, trades and level 2.
 * It formats them as text and orders subscriptions so that options sort after every other symbol
 * type, with options ordered among themselves by strike.
 */
namespace Integrity
{
    using System;

    using AuthenticodeExaminer;

    using TradingPlatform.BusinessLayer;

    internal class SymbolSubscription : IComparable<SymbolSubscription>
    {
        private JaldeNor.BarchartWebServicesInstrument symbol;

        private bool level1;

        private bool trade;

        private bool level2;

        public JaldeNor.BarchartWebServicesInstrument Symbol
        {
            get => symbol;
            set => symbol = value;
        }

        public bool Level1
        {
            get => level1;
            set => level1 = value;
        }

        public bool Trade
        {
            get => trade;
            set => trade = value;
        }

        public bool Level2
        {
            get => level2;
            set => level2 = value;
        }

        public bool HasAnySubscriptions => this.Level1 || this.Level2 || this.Trade;

        public override string ToString()
        {
            // Level 1 and trade share one suffix, so either flag or both adds it once; level 2
            // adds its own suffix.
            return this.Symbol.Name + Properties.Resources.냎() + (this.Level1 || this.Trade ? Properties.Resources.낰() : string.Empty) + (this.Level2 ? Properties.Resources.낣() : string.Empty);
        }

        /// <summary>
        /// Example: a non-option (rank 1) against an option (rank 10) returns negative; two options
        /// with strikes 50 and 40 return positive.
        /// </summary>
        public int CompareTo(SymbolSubscription other)
        {
            int ownRank = 1;
            // A null symbol, or a null other, ranks 1.
            if (this.Symbol != null && JaldeNor.JaldeNor.GetSymbolType(this.Symbol, null) == SymbolType.Options)
            {
                ownRank = 10;
            }

            int otherRank = 1;
            if (other != null && other.Symbol != null && JaldeNor.JaldeNor.GetSymbolType(other.Symbol, null) == SymbolType.Options)
            {
                otherRank = 10;
            }

            int result = ownRank.CompareTo(otherRank);
            // Two non-options always compare equal, whatever their names.
            if (result == 0 && ownRank == 10 && otherRank == 10)
            {
                result = this.Symbol.Strike.CompareTo(other.Symbol.Strike);
            }

            return result;
        }
    }
}
