using System;
using TradingPlatform.BusinessLayer;

namespace RangeBreakoutStrategy
{
    /// <summary>
    /// Tracks SL, TP and trailing stop levels for one position and sets a flag once the last price
    /// reaches a level. Levels are prices; offsets are whole ticks from the entry price.
    /// </summary>
    public class PositionManager : IDisposable
    {
        #region Private fields

        private int? trailingStopOffset;
        private double? trailingLimitPrice;
        private Position position;

        #endregion Private fields

        #region Public properties

        /// <summary>
        /// Stop loss price
        /// </summary>
        public double? StopLossPrice { get; private set; }

        /// <summary>
        /// Take profit price
        /// </summary>
        public double? TakeProfitPrice { get; private set; }

        /// <summary>
        /// Tracking stop loss price
        /// </summary>
        public double? TrailingStopPrice { get; private set; }

        /// <summary>
        /// Flags stop loss price triggered
        /// </summary>
        public bool IsStopLossTriggered { get; private set; }

        /// <summary>
        /// Flags take profit price triggered
        /// </summary>
        public bool IsTakeProfitTriggered { get; private set; }

        /// <summary>
        /// Flags tracking stop loss price triggered
        /// </summary>
        public bool IsTrailingStopTriggered { get; private set; }

        /// <summary>
        /// Position object for internal calculations
        /// </summary>
        public Position Position
        {
            get => position;
            set
            {
                position = value;

                if (position is not null)
                {
                    // Levels are computed from this rounded value, so with tick size 0.05 an open
                    // price of 100.03 becomes 100.05 and a 10-tick SL for a buy lands at 99.55.
                    CurrentEntryPrice = RoundEntryPrice(position.Symbol, position.OpenPrice);
                }
            }
        }

        /// <summary>
        /// Symbol object for internal calculations
        /// </summary>
        public Symbol Symbol { get; private set; }

        /// <summary>
        /// Actual entry price. This value is rounded to symbol tick size.
        /// </summary>
        public double CurrentEntryPrice { get; private set; }

        #endregion Public properties

        /// <summary>
        /// Constructor
        /// </summary>
        public PositionManager(Position position)
        {
            // Symbol is set first and is not taken from later Position assignments, so a new
            // position with another symbol keeps using this symbol's tick size.
            Symbol = position.Symbol;
            Position = position;
        }

        /// <summary>
        /// New data handler. Should be called in ProcessNewLast method to control offensive positions.
        /// </summary>
        internal void ProcessNewLast(Last last)
        {
            if (StopLossPrice.HasValue)
            {
                // A buy stops out at or below the level and a sell at or above it. The flag is
                // recomputed on every tick, so it can turn false again if price moves back.
                IsStopLossTriggered = Position.Side == Side.Buy ? last.Price <= StopLossPrice.Value : last.Price >= StopLossPrice.Value;
            }

            if (TakeProfitPrice.HasValue)
            {
                IsTakeProfitTriggered = Position.Side == Side.Buy ? last.Price >= TakeProfitPrice.Value : last.Price <= TakeProfitPrice.Value;
            }

            if (TrailingStopPrice.HasValue)
            {
                IsTrailingStopTriggered = Position.Side == Side.Buy ? last.Price <= TrailingStopPrice.Value : last.Price >= TrailingStopPrice.Value;

                // The stop only moves while it has not been hit, so a triggered level stays where
                // it fired.
                if (!IsTrailingStopTriggered)
                {
                    // Requires a trailing stop set through SetTrailingStop, because the offset is
                    // read with .Value and throws when it is null.
                    var trailingStopPrice = CalculateTrailingStop(last.Price, Position.Side, trailingStopOffset.Value, Symbol.TickSize);

                    // Move SL to next tick
                    if (Position.Side == Side.Buy && trailingStopPrice > TrailingStopPrice.Value)
                    {
                        // The limit caps how far a buy stop can trail. Once a new stop would pass
                        // it, the stop is pinned at the limit.
                        if (!trailingLimitPrice.HasValue || trailingLimitPrice.Value >= trailingStopPrice)
                        {
                            TrailingStopPrice = trailingStopPrice;
                        }
                        else if (trailingLimitPrice.Value < trailingStopPrice)
                        {
                            // SL is already above limit price, set SL to limit price
                            TrailingStopPrice = trailingLimitPrice.Value;
                        }
                    }
                    else if (Position.Side == Side.Sell && trailingStopPrice < TrailingStopPrice.Value)
                    {
                        // This mirrors the buy case: a sell stop only moves down and is held at
                        // the limit once it would go below it.
                        if (!trailingLimitPrice.HasValue || trailingLimitPrice.Value <= trailingStopPrice)
                        {
                            TrailingStopPrice = trailingStopPrice;
                        }
                        else if (trailingLimitPrice.Value > trailingStopPrice)
                        {
                            // SL is already below limit price, set SL to limit price
                            TrailingStopPrice = trailingLimitPrice.Value;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Dispose object
        /// </summary>
        public void Dispose()
        {
            // Clears every level and flag before the position and symbol are released.
            Remove(true, true, true);
            Position = null;
            Symbol = null;
        }

        /// <summary>
        /// Set trailing stop
        /// </summary>
        /// <param name="trailingStartPrice">Initial stop loss price</param>
        /// <param name="limitPrice">Stop price limit</param>
        /// <param name="entryPrice">Base price for calculate offset. By default it used CurrentEntryPrice</param>
        internal void SetTrailingStop(double trailingStartPrice, double? limitPrice = null, double? entryPrice = null)
        {
            entryPrice ??= CurrentEntryPrice;
            trailingLimitPrice = limitPrice;
            // Decimal arithmetic keeps floating-point error out of the tick count, and the cast
            // truncates. Entry 100.00, start 99.50 and tick 0.05 give an offset of 10 ticks.
            // Partial ticks are dropped.
            trailingStopOffset = (int)Math.Abs(((decimal)entryPrice.Value - (decimal)trailingStartPrice) / (decimal)Symbol.TickSize);
            // The stop starts at the given price, not the entry minus the truncated offset. Later
            // moves use the offset.
            TrailingStopPrice = trailingStartPrice;
        }

        /// <summary>
        /// Set trailing stop
        /// </summary>
        /// <param name="offset">Offset from CurrentEntryPrice</param>
        /// <param name="limitPrice">Stop price limit</param>
        internal void SetTrailingStop(int offset, double? limitPrice = null)
        {
            trailingLimitPrice = limitPrice;
            trailingStopOffset = offset;
            // The starting stop sits offset ticks on the losing side of the entry, the same way an
            // SL is placed.
            TrailingStopPrice = CalculateTrailingStop(CurrentEntryPrice, Position.Side, trailingStopOffset.Value, Symbol.TickSize);
        }

        /// <summary>
        /// Set take profit
        /// </summary>
        /// <param name="offset">Offset from CurrentEntryPrice</param>
        internal void SetTakeProfit(int offset)
        {
            TakeProfitPrice = CalculateTakeFrofit(CurrentEntryPrice, Position.Side, offset, Symbol.TickSize);
        }

        /// <summary>
        /// Set SL
        /// </summary>
        /// <param name="offset">Offset from CurrentEntryPrice</param>
        internal void SetStopLoss(int offset)
        {
            StopLossPrice = CalculateStopLoss(CurrentEntryPrice, Position.Side, offset, Symbol.TickSize);
        }

        /// <summary>
        /// Reset SL/TP/TS values to null and flags to false
        /// </summary>
        internal void Remove(bool removeSL = false, bool removeTP = false, bool removeTS = false)
        {
            if (removeSL)
            {
                StopLossPrice = null;
                IsStopLossTriggered = false;
            }

            if (removeTP)
            {
                TakeProfitPrice = null;
                IsTakeProfitTriggered = false;
            }

            if (removeTS)
            {
                TrailingStopPrice = null;
                IsTrailingStopTriggered = false;
            }
        }

        private static double CalculateStopLoss(double entryPrice, Side side, int offset, double tickSize)
        {
            // The same offset gives prices on opposite sides for buy and sell. A buy at 100 with
            // offset 10 and tick 0.05 gives 99.50, and a sell gives 100.50.
            return side == Side.Buy ? entryPrice - offset * tickSize : entryPrice + offset * tickSize;
        }

        private static double CalculateTakeFrofit(double entryPrice, Side side, int offset, double tickSize)
        {
            return side == Side.Buy ? entryPrice + offset * tickSize : entryPrice - offset * tickSize;
        }

        private static double CalculateTrailingStop(double entryPrice, Side side, int offset, double tickSize)
        {
            // A trailing stop is an SL measured from the current price instead of the entry, so a
            // rise of one tick moves a buy stop up by one tick.
            return CalculateStopLoss(entryPrice, side, offset, tickSize);
        }

        /// <summary>
        /// Round entry price to symbol tick size
        /// </summary>
        private static double RoundEntryPrice(Symbol symbol, double entryPrice)
        {
            // With no symbol the price is used unrounded.
            return symbol?.RoundPriceToTickSize(entryPrice) ?? entryPrice;
        }
    }
}
