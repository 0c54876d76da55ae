// 052's vendor names its request pair ForexPair; the part's client (AlphaVantage.Net) holds it as CurrencyParameter
// (FromCurrency, ToCurrency). This alias points the vendor's name at that one type.
global using ForexPair = AlphaVantage.Net.CurrencyParameter;
