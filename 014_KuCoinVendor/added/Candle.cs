namespace KuCoinVendor.API.SpotExchange.Data
{
    using System;

    /// <summary>One kline row of /api/v1/market/candles, as JsonSpotCandleItemConverter fills it.</summary>
    class Candle
    {
        public DateTime Time { get; set; }
        public double Open { get; set; }
        public double Close { get; set; }
        public double High { get; set; }
        public double Low { get; set; }
        public double Volume { get; set; }
        public double Amount { get; set; }
    }
}
