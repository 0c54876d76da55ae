using System.Reflection;

namespace TaiPanVendor.RTD.Models
{
    /// <summary>
    /// Values are implicit by position (None 0, Buy 1, Sell 2, NotSet 3); inserting a member shifts
    /// later numbers.
    /// </summary>
    [Obfuscation(Exclude = true)]
    internal enum TaiPanLastItemAggressor
    {
        /// <summary>
        /// Not Set.
        /// </summary>
        None,

        /// <summary>
        /// Buyer was for Aggressor.
        /// </summary>
        Buy,

        /// <summary>
        /// Seller was for Aggressor.
        /// </summary>
        Sell,

        /// <summary>
        /// Aggressor is not set.
        /// </summary>
        NotSet
    }
}
