namespace AlphaVantage.Net
{
    /// <summary>
    /// The client's resource texts (the resource file is absent): the service's documented query names and values and
    /// the media types APIClient tells apart. The client sends Compact as the data type and reads CSV rows back, so it
    /// names the CSV format.
    /// </summary>
    internal static class AlphaVantageResources
    {
        public const string SymbolSearch = "SYMBOL_SEARCH";
        public const string Keywords = "keywords";
        public const string CurrencyExchangeRate = "CURRENCY_EXCHANGE_RATE";
        public const string GlobalQuote = "GLOBAL_QUOTE";
        public const string Market = "market";
        public const string Full = "full";
        public const string Compact = "csv";
        public const string MediaTypeFufix = "text/csv";
        public const string MediaTypeJson = "application/json";
    }
}
