/*
 * Holds two small Newtonsoft models. The first is one historical candle with open, close, low,
 * high, volume and amount values, plus a start timestamp that StartTime converts on read. The
 * second is a message that reads only the JSON event field.
 */
#nullable enable
using Newtonsoft.Json;
using System;
using System.Security.Cryptography;

namespace WooXVendor.Models
{
    internal class WooXHistoricalKline
    {
        private double? open;
        private double? close;
        private double? low;
        private double? high;
        private double? volume;
        private double? amount;

        [JsonProperty("start_timestamp")]
        internal long? startTimestamp;

        [JsonProperty("open")]
        public double? Open
        {
            get => open;
            set => open = value;
        }

        [JsonProperty("close")]
        public double? Close
        {
            get => close;
            set => close = value;
        }

        [JsonProperty("low")]
        public double? Low
        {
            get => low;
            set => low = value;
        }

        [JsonProperty("high")]
        public double? High
        {
            get => high;
            set => high = value;
        }

        [JsonProperty("volume")]
        public double? Volume
        {
            get => volume;
            set => volume = value;
        }

        [JsonProperty("amount")]
        public double? Amount
        {
            get => amount;
            set => amount = value;
        }

        public DateTime StartTime => TimeConverter.FromTimestamp(startTimestamp);
    }

    /// <summary>
    /// Newtonsoft's default settings ignore any other fields in the message, and Event is null when
    /// the event field is absent.
    /// </summary>
    internal class WooXEventMessage
    {
        private string eventName;
        
        [JsonProperty("event")]
        public string Event
        {
            get => eventName;
            set => eventName = value;
        }
    }
}
