namespace BinanceVendor.Misc
{
    using System;

    /// <summary>
    /// Represents a key that identifies a position in Binance, consisting of a symbol and side.
    /// </summary>
    /// <remarks>Combines the trading symbol and the position side. It provides a method to generate a string ID
    /// from the hash code and implements the <see cref="IEquatable{T}"/> interface for equality checks.</remarks>
    public readonly struct BinancePositionKey(string symbol, string side) : IEquatable<BinancePositionKey>
    {
        private readonly string positionSymbol = symbol;
        private readonly string positionSide = side;

        /// <summary>
        /// The ID comes from the hash, and string hashes vary per process, so IDs must not be
        /// persisted; distinct keys may also collide.
        /// </summary>
        public string ToId() => GetHashCode().ToString();

        /// <summary>
        /// Ordinal comparison of both parts; null parts compare equal to each other.
        /// </summary>
        public bool Equals(BinancePositionKey other) => positionSymbol == other.positionSymbol && positionSide == other.positionSide;

        public override bool Equals(object obj) => obj is BinancePositionKey key && Equals(key);

        /// <summary>
        /// Combines the same two fields Equals compares, keeping equal keys' hashes equal.
        /// </summary>
        public override int GetHashCode() => HashCode.Combine(positionSymbol, positionSide);
    }
}
