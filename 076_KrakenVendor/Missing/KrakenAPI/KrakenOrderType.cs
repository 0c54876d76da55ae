namespace KrakenAPI
{
    /// <summary>How a trade's order was placed, as the trades reply marks it ("m" market, else limit).</summary>
    internal enum KrakenOrderType
    {
        Market,
        Limit,
    }
}
