namespace 냶;

/// <summary>
/// What a candle series is made of: trades (the bare symbol) or, with a symbol prefix, the mark price, the funding
/// rate or the open interest (DeltaApiParameters.Mark, Funding, OpenInterest).
/// </summary>
internal enum DeltaCandleSource
{
    Trades,
    Mark,
    Funding,
    OpenInterest,
}
