namespace PoloniexVendor.PoloniexAPI.Utilities
{
    internal static class TickersHelper
    {
        /// <summary>
        /// Platform name of an exchange pair: "BTC_ETH" becomes "ETH/BTC".
        /// </summary>
        public static string GetSymbol(string poloniexSymbol) => PoloniexConstants.GetDescription(poloniexSymbol);
    }
}
