namespace CoinbaseProVendor.Base
{
    /// <summary>
    /// The data kind of a subscription request: quotes and trades come from the ticker channel, level2 from the book.
    /// </summary>
    internal enum CoinbaseQuoteType
    {
        quote,
        last,
        level2
    }
}
