/*
 * Wraps a streamer Trade message as a read-only view: Symbol and LocateCode come from the base
 * class, and every other property reads the wrapped trade on each access. The flag properties and
 * Format pass the raw integer Flags to the Trade.FLAGS helpers. AggressorFlag translates the
 * message's RangeIndicator into SelmeRenAggressorFlag. Format builds one line of text with the
 * time, price, size and the names of the flags that hold.
 */
using SelmeRen.Streamer.Message.Marketdata;
using System;
using System.Text;

namespace SelmeRen.API.Models.MarketData
{
    /// <summary>
    /// Underlying values run NotSet 0, None 1, Buy 2 and Sell 3, so default(SelmeRenAggressorFlag)
    /// is NotSet; the alias names add no new values, and Bid == Buy compares true.
    /// </summary>
    public enum SelmeRenAggressorFlag
    {
        NotSet,
        None,
        Buy,
        Sell,
        // Names the vendor (054) reads.
        Bid = Buy,
        Ask = Sell,
        Auto = None,
    }

    public class SelmeRenTrade : SelmeRenMarketData
    {
        public string Excode { get { return trade.Excode; } }
        public long? Timestamp { get { return trade.Timestamp; } }
        public long? AccumulatedVolume { get { return trade.AccumulatedVolume; } }
        public string BuyerId { get { return trade.BuyerId; } }
        public int? Flags { get { return trade.Flags; } }
        public char? Indicator { get { return trade.Indicator; } }
        public long? MatchId { get { return trade.MatchId; } }
        public double? Price { get { return trade.Price; } }
        public string SellerId { get { return trade.SellerId; } }
        public int? SequenceNumber { get { return trade.SequenceNumber; } }
        public double? Size { get { return trade.Size; } }
        public double? Vwap { get { return trade.Vwap; } }

        /// <summary>
        /// When the message carries no Flags, each of these six properties reports true rather than
        /// false; when a value is present, the matching Trade.FLAGS test decides.
        /// </summary>
        public bool IsATrade { get { return Flags.HasValue ? Trade.FLAGS.IsATrade(Flags.Value) : true; } }
        public bool IsParticipantOnly { get { return Flags.HasValue ? Trade.FLAGS.IsParticipantOnly(Flags.Value) : true; } }
        public bool IsUpdateLast { get { return Flags.HasValue ? Trade.FLAGS.IsUpdateLast(Flags.Value) : true; } }
        public bool IsAfterHoursTrade { get { return Flags.HasValue ? Trade.FLAGS.IsAfterHoursTrade(Flags.Value) : true; } }
        public bool IsTradeThroughExempt { get { return Flags.HasValue ? Trade.FLAGS.IsTradeThroughExempt(Flags.Value) : true; } }
        public bool IsIncrementVolume { get { return Flags.HasValue ? Trade.FLAGS.IsIncrementVolume(Flags.Value) : true; } }
        public SelmeRenAggressorFlag AggressorFlag
        {
            get
            {
                // Each known RangeIndicator maps by name to the member of the same name, so the
                // result does not depend on the two enums sharing numeric values.
                switch (trade.RangeIndicator)
                {
                    case RangeIndicator.Sell:
                        return SelmeRenAggressorFlag.Sell;
                    case RangeIndicator.Buy:
                        return SelmeRenAggressorFlag.Buy;
                    case RangeIndicator.None:
                        return SelmeRenAggressorFlag.None;
                    case RangeIndicator.NotSet:
                        return SelmeRenAggressorFlag.NotSet;
                    // Any RangeIndicator value outside the four named cases, such as a cast
                    // integer, also yields NotSet.
                    default:
                        return SelmeRenAggressorFlag.NotSet;
                }
            }
        }

        private Trade trade { get; }
        /// <summary>
        /// Internal, so outside assemblies cannot construct it; the same Trade goes to the base
        /// class, which keeps Symbol and the trade fields from one message.
        /// </summary>
        internal SelmeRenTrade(Trade trade) : base(trade)
        {
            this.trade = trade;
        }

        /// <summary>
        /// Returns text such as "ABC. &lt;time&gt; | 10.5\t| 200\t| IsATrade IsOpen", where each
        /// flag name that holds is appended with a leading space, in the fixed order of the checks
        /// below.
        /// </summary>
        public string Format()
        {
            // Timestamp.Value throws InvalidOperationException when the trade has no timestamp;
            // otherwise the value is read as Unix milliseconds and shown as UTC clock time,
            // because FromUnixTimeMilliseconds yields offset zero and .DateTime drops the offset.
            var stringBuilder = new StringBuilder($"{Symbol}. {DateTimeOffset.FromUnixTimeMilliseconds(this.Timestamp.Value).DateTime} | {Price}\t| {Size}\t|");
            // Without flags, the text ends after the trailing bar of the size column and carries
            // no flag names.
            if (trade.Flags.HasValue)
            {
                int flags = trade.Flags.Value;
                // The checks are independent, so several names can appear; their sequence follows
                // the order here, not alphabetical order, so IsFromBook comes before IsCorrection.
                if (Trade.FLAGS.IgnoreHighLow(flags))
                {
                    stringBuilder.Append(" IgnoreHighLow");
                }
                if (Trade.FLAGS.IgnoreOpen(flags))
                {
                    stringBuilder.Append(" IgnoreOpen");
                }
                if (Trade.FLAGS.IsAfterHoursTrade(flags))
                {
                    stringBuilder.Append(" IsAfterHoursTrade");
                }
                if (Trade.FLAGS.IsATrade(flags))
                {
                    stringBuilder.Append(" IsATrade");
                }
                if (Trade.FLAGS.IsBlockTrade(flags))
                {
                    stringBuilder.Append(" IsBlockTrade");
                }
                if (Trade.FLAGS.IsCancel(flags))
                {
                    stringBuilder.Append(" IsCancel");
                }
                if (Trade.FLAGS.IsClose(flags))
                {
                    stringBuilder.Append(" IsClose");
                }
                if (Trade.FLAGS.IsFromBook(flags))
                {
                    stringBuilder.Append(" IsFromBook");
                }
                if (Trade.FLAGS.IsCorrection(flags))
                {
                    stringBuilder.Append(" IsCorrection");
                }
                if (Trade.FLAGS.IsHigh(flags))
                {
                    stringBuilder.Append(" IsHigh");
                }
                if (Trade.FLAGS.IsIncrementVolume(flags))
                {
                    stringBuilder.Append(" IsIncrementVolume");
                }
                if (Trade.FLAGS.IsLow(flags))
                {
                    stringBuilder.Append(" IsLow");
                }
                if (Trade.FLAGS.IsOpen(flags))
                {
                    stringBuilder.Append(" IsOpen");
                }
                if (Trade.FLAGS.IsParticipantOnly(flags))
                {
                    stringBuilder.Append(" IsParticipantOnly");
                }
                if (Trade.FLAGS.IsTradeThroughExempt(flags))
                {
                    stringBuilder.Append(" IsTradeThroughExempt");
                }
                if (Trade.FLAGS.IsUpdateAfterHours(flags))
                {
                    stringBuilder.Append(" IsUpdateAfterHours");
                }
                if (Trade.FLAGS.IsUpdateLast(flags))
                {
                    stringBuilder.Append(" IsUpdateLast");
                }
                if (Trade.FLAGS.IsUpdateVolume(flags))
                {
                    stringBuilder.Append(" IsUpdateVolume");
                }
            }
            return stringBuilder.ToString();
        }
    }
}
