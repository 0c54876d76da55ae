/*
 * Holds two strings as one value that compares and hashes without regard to letter case, using the
 * invariant culture. Equality and hash code use matching comparisons, so pairs that compare equal
 * also hash equal and the struct can key hashed collections.
 */
namespace PrinoZo.Misc
{
    internal readonly struct CaseInsensitivePair : IEquatable<CaseInsensitivePair>
    {
        private readonly string first;
        private readonly string second;

        public CaseInsensitivePair(string first, string second)
        {
            this.first = first;
            this.second = second;
        }

        public bool Equals(CaseInsensitivePair other)
        {
            // Order matters: ("ab","cd") equals ("AB","Cd") but not ("cd","ab"). Two null fields,
            // as in a default struct, compare equal.
            return string.Equals(first, other.first, StringComparison.InvariantCultureIgnoreCase) && string.Equals(second, other.second, StringComparison.InvariantCultureIgnoreCase);
        }

        public override bool Equals(object? obj)
        {
            return obj is CaseInsensitivePair other && Equals(other);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // A null field adds 0. The first hash is multiplied by 397 before the XOR, so
                // swapped pairs usually hash differently, and unchecked lets the product wrap on
                // overflow instead of throwing.
                return (first != null ? StringComparer.InvariantCultureIgnoreCase.GetHashCode(first) : 0) * 397 ^
                       (second != null ? StringComparer.InvariantCultureIgnoreCase.GetHashCode(second) : 0);
            }
        }
    }
}
