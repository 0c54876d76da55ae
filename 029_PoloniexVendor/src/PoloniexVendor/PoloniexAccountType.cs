// ReSharper disable once CheckNamespace
namespace PoloniexVendor
{
    /// <summary>
    /// Specific type of the Poloniex account enter point
    /// </summary>
    public enum PoloniexAccountType
    {
        /// <summary>
        /// Marks no account type; the string lookup never produces it.
        /// </summary>
        None = -1,

        Spot = 0, // Registered customers may also transfer funds to and from their Exchange and Margin accounts.
        Margin = 1, // For trading on margin. Leverage applies to all balances in the margin account
        Lending = 2, // The lending account does not trade but allows you to earn interest on your funds
        Exchange = Spot,
    }
}
