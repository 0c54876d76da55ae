/*
 * Holds price samples as mutable classes with value equality written in the style of C# records.
 * CustomPriceData carries tick values, price, volumes, open interest and funding rate, and
 * CandleData extends it with high and low. Equality, hashing, ToString and Clone all go through
 * virtual members: EqualityContract makes objects of different runtime types unequal, PrintMembers
 * writes base fields before derived ones, and Clone calls a protected copy constructor that copies
 * every field. Double fields start as NaN and long fields at 0.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using HistoryProcessorContainer.Core;

namespace HistoryProcessorContainer.Data
{
    /// <summary>
    /// A CandleData never equals a plain CustomPriceData with the same base fields, because their
    /// EqualityContract values differ.
    /// </summary>
    internal class CandleData : CustomPriceData, IEquatable<CandleData>
    {
        private double high;

        private double low;

        /// <summary>
        /// Returning typeof(CandleData) makes the base Equals reject objects of any other runtime
        /// type and feeds this type into the base hash.
        /// </summary>
        protected override Type EqualityContract => typeof(CandleData);

        public double High
        {
            get
            {
                return high;
            }
            set
            {
                high = value;
            }
        }

        public double Low
        {
            get
            {
                return low;
            }
            set
            {
                low = value;
            }
        }

        public override string ToString()
        {
            StringBuilder stringBuilder = new StringBuilder();
            stringBuilder.Append("CandleData");
            stringBuilder.Append(" { ");
            // PrintMembers returns true after writing, so a space goes before the closing brace,
            // giving output such as "CandleData { TicksLeft = 0, ..., High = NaN, Low = NaN }";
            // numbers use the current culture.
            if (PrintMembers(stringBuilder))
            {
                stringBuilder.Append(' ');
            }

            stringBuilder.Append('}');
            return stringBuilder.ToString();
        }

        protected override bool PrintMembers(StringBuilder builder)
        {
            // Base fields come first, and the comma separates them from High and Low.
            if (base.PrintMembers(builder))
            {
                builder.Append(", ");
            }

            builder.Append("High = ");
            builder.Append(High.ToString());
            builder.Append(", Low = ");
            builder.Append(Low.ToString());
            return true;
        }

        public static bool operator !=(CandleData left, CandleData right)
        {
            return !(left == right);
        }

        public static bool operator ==(CandleData left, CandleData right)
        {
            // The reference check handles both-null and same-instance cases; a null left with a
            // non-null right gives false without calling Equals.
            return (object)left == right || ((object)left != null && left.Equals(right));
        }

        public override int GetHashCode()
        {
            // Extends the base hash with high and low using the same multiplier as the base,
            // matching the fields Equals compares so equal objects hash equally.
            return (base.GetHashCode() * -1521134295 + EqualityComparer<double>.Default.GetHashCode(high)) * -1521134295 + EqualityComparer<double>.Default.GetHashCode(low);
        }

        public override bool Equals(object obj)
        {
            // A null or non-CandleData argument becomes null, and base.Equals then returns false
            // before other.high is read.
            return Equals(obj as CandleData);
        }

        public sealed override bool Equals(CustomPriceData other)
        {
            // Sealed and routed through the object overload, so a CustomPriceData argument is
            // still judged by the CandleData rules, including high and low.
            return Equals((object)other);
        }

        public virtual bool Equals(CandleData other)
        {
            // EqualityComparer<double>.Default treats NaN as equal to NaN, so two fresh instances
            // compare equal even though NaN == NaN is false.
            return (object)this == other || (base.Equals((CustomPriceData)other) && EqualityComparer<double>.Default.Equals(high, other.high) && EqualityComparer<double>.Default.Equals(low, other.low));
        }

        public override CandleData Clone()
        {
            // The copy constructor copies the base fields and then high and low; all are value
            // types, so the clone shares no state with the source.
            return new CandleData(this);
        }

        protected CandleData(CandleData original)
            : base(original)
        {
            high = original.high;
            low = original.low;
        }

        public CandleData()
        {
            // High and Low read as NaN until assigned; any test for a set value must use
            // double.IsNaN, since == with NaN is always false.
            high = double.NaN;
            low = double.NaN;
        }
    }
}

namespace HistoryProcessorContainer.Core
{
    /// <summary>
    /// Equality requires both operands to share the same EqualityContract, so comparisons across
    /// the class hierarchy return false.
    /// </summary>
    internal class CustomPriceData : IEquatable<CustomPriceData>
    {
        private long ticksLeft;

        private long ticksRight;

        private double price;

        private double volume;

        private double quoteAssetVolume;

        private long ticks;

        private double openInterest;

        private double fundingRate;

        /// <summary>
        /// Derived types override this to return their own type; Equals compares it and GetHashCode
        /// hashes it first.
        /// </summary>
        protected virtual Type EqualityContract => typeof(CustomPriceData);

        public long TicksLeft
        {
            get
            {
                return ticksLeft;
            }
            set
            {
                ticksLeft = value;
            }
        }

        public long TicksRight
        {
            get
            {
                return ticksRight;
            }
            set
            {
                ticksRight = value;
            }
        }

        public double Price
        {
            get
            {
                return price;
            }
            set
            {
                price = value;
            }
        }

        public double Volume
        {
            get
            {
                return volume;
            }
            set
            {
                volume = value;
            }
        }

        public double QuoteAssetVolume
        {
            get
            {
                return quoteAssetVolume;
            }
            set
            {
                quoteAssetVolume = value;
            }
        }

        public long Ticks
        {
            get
            {
                return ticks;
            }
            set
            {
                ticks = value;
            }
        }

        public double OpenInterest
        {
            get
            {
                return openInterest;
            }
            set
            {
                openInterest = value;
            }
        }

        public double FundingRate
        {
            get
            {
                return fundingRate;
            }
            set
            {
                fundingRate = value;
            }
        }

        public override string ToString()
        {
            StringBuilder stringBuilder = new StringBuilder();
            stringBuilder.Append("CustomPriceData");
            stringBuilder.Append(" { ");
            if (PrintMembers(stringBuilder))
            {
                stringBuilder.Append(' ');
            }

            stringBuilder.Append('}');
            return stringBuilder.ToString();
        }

        protected virtual bool PrintMembers(StringBuilder builder)
        {
            // Guards against stack overflow when PrintMembers chains run deep, throwing
            // InsufficientExecutionStackException instead.
            RuntimeHelpers.EnsureSufficientExecutionStack();
            builder.Append("TicksLeft = ");
            builder.Append(TicksLeft.ToString());
            builder.Append(", TicksRight = ");
            builder.Append(TicksRight.ToString());
            builder.Append(", Price = ");
            builder.Append(Price.ToString());
            builder.Append(", Volume = ");
            builder.Append(Volume.ToString());
            builder.Append(", QuoteAssetVolume = ");
            builder.Append(QuoteAssetVolume.ToString());
            builder.Append(", Ticks = ");
            builder.Append(Ticks.ToString());
            builder.Append(", OpenInterest = ");
            builder.Append(OpenInterest.ToString());
            builder.Append(", FundingRate = ");
            builder.Append(FundingRate.ToString());
            return true;
        }

        public static bool operator !=(CustomPriceData left, CustomPriceData right)
        {
            return !(left == right);
        }

        public static bool operator ==(CustomPriceData left, CustomPriceData right)
        {
            return (object)left == right || ((object)left != null && left.Equals(right));
        }

        public override int GetHashCode()
        {
            // Folds the contract type and all eight fields in declaration order with one
            // multiplier; int overflow wraps silently in the default unchecked context.
            return (((((((EqualityComparer<Type>.Default.GetHashCode(EqualityContract) * -1521134295 + EqualityComparer<long>.Default.GetHashCode(ticksLeft)) * -1521134295 + EqualityComparer<long>.Default.GetHashCode(ticksRight)) * -1521134295 + EqualityComparer<double>.Default.GetHashCode(price)) * -1521134295 + EqualityComparer<double>.Default.GetHashCode(volume)) * -1521134295 + EqualityComparer<double>.Default.GetHashCode(quoteAssetVolume)) * -1521134295 + EqualityComparer<long>.Default.GetHashCode(ticks)) * -1521134295 + EqualityComparer<double>.Default.GetHashCode(openInterest)) * -1521134295 + EqualityComparer<double>.Default.GetHashCode(fundingRate);
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as CustomPriceData);
        }

        public virtual bool Equals(CustomPriceData other)
        {
            // The EqualityContract test comes before any field comparison, so a base object never
            // equals a derived one; fields are then compared in declaration order.
            return (object)this == other || ((object)other != null && EqualityContract == other.EqualityContract && EqualityComparer<long>.Default.Equals(ticksLeft, other.ticksLeft) && EqualityComparer<long>.Default.Equals(ticksRight, other.ticksRight) && EqualityComparer<double>.Default.Equals(price, other.price) && EqualityComparer<double>.Default.Equals(volume, other.volume) && EqualityComparer<double>.Default.Equals(quoteAssetVolume, other.quoteAssetVolume) && EqualityComparer<long>.Default.Equals(ticks, other.ticks) && EqualityComparer<double>.Default.Equals(openInterest, other.openInterest) && EqualityComparer<double>.Default.Equals(fundingRate, other.fundingRate));
        }

        public virtual CustomPriceData Clone()
        {
            // CandleData overrides this with a covariant return, so Clone on a CandleData held as
            // CustomPriceData still yields a CandleData.
            return new CustomPriceData(this);
        }

        protected CustomPriceData(CustomPriceData original)
        {
            // Copies the backing fields directly, without going through the property setters.
            ticksLeft = original.ticksLeft;
            ticksRight = original.ticksRight;
            price = original.price;
            volume = original.volume;
            quoteAssetVolume = original.quoteAssetVolume;
            ticks = original.ticks;
            openInterest = original.openInterest;
            fundingRate = original.fundingRate;
        }

        public CustomPriceData()
        {
            // Only the double fields are set to NaN; TicksLeft, TicksRight and Ticks stay 0.
            price = double.NaN;
            volume = double.NaN;
            quoteAssetVolume = double.NaN;
            openInterest = double.NaN;
            fundingRate = double.NaN;
        }
    }
}
