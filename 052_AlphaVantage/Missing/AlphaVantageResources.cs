namespace AlphaVantage.Net
{
    /// <summary>
    /// The client's resource texts (the resource file is absent): the service's documented query names and values and
    /// the media types APIClient tells apart. Full and Compact are the output sizes; the data type the client sends is csv.
    /// </summary>
    internal static class AlphaVantageResources
    {
        public const string SymbolSearch = "SYMBOL_SEARCH";
        public const string Keywords = "keywords";
        public const string CurrencyExchangeRate = "CURRENCY_EXCHANGE_RATE";
        public const string GlobalQuote = "GLOBAL_QUOTE";
        public const string Market = "market";
        public const string Full = "full";
        public const string Compact = "compact";
        public const string MediaTypeFufix = "text/csv";
        public const string MediaTypeJson = "application/json";
    }
}
