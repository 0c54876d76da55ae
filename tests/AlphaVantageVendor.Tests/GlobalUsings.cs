// The part's name of its request pair (its own alias, 052_AlphaVantage/Missing/Joins.cs).
global using ForexPair = AlphaVantage.Net.CurrencyParameter;
