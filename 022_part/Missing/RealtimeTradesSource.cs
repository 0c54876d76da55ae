namespace 낙;

/// <summary>Where real-time trades come from; the values are the ones the settings store (trades 0, external 1, candles 2).</summary>
internal enum RealtimeTradesSource
{
    낒냰낓 = 0,
    낒냰낻 = 1,
    낒냰냐 = 2,
}
