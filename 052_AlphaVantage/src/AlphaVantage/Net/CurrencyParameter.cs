/*
 * Holds the currency pair that APIClient places into request query parameters.
 */
namespace AlphaVantage.Net
{
    internal sealed class CurrencyParameter
    {
        public string FromCurrency { get; set; }
        public string ToCurrency { get; set; }
    }
}
