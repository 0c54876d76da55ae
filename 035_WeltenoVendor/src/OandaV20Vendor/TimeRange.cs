/*
 * Immutable pair of From and To instants, compared by value, with a fixed day-first text form.
 */
using System;

namespace OandaV20Vendor
{
    internal readonly struct TimeRange : IEquatable<TimeRange>
    {
        internal readonly DateTime From;
        internal readonly DateTime To;

        internal TimeRange(DateTime from, DateTime to)
        {
            this.From = from;
            this.To = to;
        }

        public override bool Equals(object obj)
        {
            if (!(obj is TimeRange))
            {
                return false;
            }

            return this.Equals((TimeRange)obj);
        }

        /// <summary>
        /// DateTime == compares ticks only and ignores Kind, so a UTC value and a Local value with
        /// equal ticks make ranges equal.
        /// </summary>
        public bool Equals(TimeRange tr)
        {
            return this.To == tr.To && this.From == tr.From;
        }

        /// <summary>
        /// Multiplying the two hashes gives equal ranges equal hashes, but a range and its reverse
        /// (From and To swapped) also share a hash.
        /// </summary>
        public override int GetHashCode()
        {
            return this.From.GetHashCode() * this.To.GetHashCode();
        }

        public override string ToString()
        {
            // In the custom format, ':' is the current culture's time separator, so the output can
            // vary by culture, while the dots and the space are literal.
            return $"{From:dd.MM.yyyy HH:mm:ss.fff} - {To:dd.MM.yyyy HH:mm:ss.fff}";
        }
    }
}
