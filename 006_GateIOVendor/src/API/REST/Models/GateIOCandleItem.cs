/*
 * Holds one candle (open time, open, close, high, low and optional volumes) as a trading
 * transaction; JsonCandleItemConverter fills it from JSON instead of property-name mapping.
 */
using GateIOVendor.API.REST.JsonConverters;
using System;
using TradingPlatform.BusinessLayer;
using GateIOVendor.API;

namespace GateIOVendor.API.REST.Models
{
    [Newtonsoft.Json.JsonConverter(typeof(JsonCandleItemConverter))]
    class GateIOCandleItem : ITradingTransaction
    {
        public DateTime Time { get; set; }
        public double Open { get; set; }
        public double Close { get; set; }
        public double High { get; set; }
        public double Low { get; set; }
        public double? Volume { get; set; }
        public double? CurrencyVolume { get; set; }
        public double? QuoteCurrencyVolume { get; set; }
        /// <summary>
        /// This always returns null, so a candle supplies no continuation id.
        /// </summary>
        public string AfterId => null;

    }
}
