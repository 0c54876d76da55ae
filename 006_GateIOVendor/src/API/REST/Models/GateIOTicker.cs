using GateIOVendor.API.REST.JsonConverters;
using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;
using System;
namespace GateIOVendor.API.REST.Models
{

    /// <summary>
    /// Ticker built entirely by JsonGateIOTickerConverter. None of its properties carry
    /// JsonProperty names, so the converter sets every field.
    /// </summary>
    [JsonConverter(typeof(JsonGateIOTickerConverter))]
    class GateIOTicker : IGateIOTicker
    {
        /// <summary>
        /// Symbol name
        /// </summary>
        private string _instrumentId;

        /// <summary>
        /// Last traded price
        /// </summary>
        private double _last;

        /// <summary>
        /// Lowest ask
        /// </summary>
        private double _lowestAsk;

        /// <summary>
        /// Highest bid
        /// </summary>
        private double _highestBid;

        /// <summary>
        /// Change percentage
        /// </summary>
        private double _changePercentage;

        /// <summary>
        /// Base volume
        /// </summary>
        private double _baseVolume;

        /// <summary>
        /// Quote volume
        /// </summary>
        private double _quoteVolume;

        /// <summary>
        /// 24h high price
        /// </summary>
        private double _high24h;

        /// <summary>
        /// 24h low price
        /// </summary>
        private double _low_24h;

        /// <summary>
        /// 	Funding rate (Null means nonfunding instruments)
        /// </summary>
        private double? _fundingRate;

        /// <summary>
        /// Timestamp in seconds
        /// </summary>
        private long _timeInSeconds;

        /// <summary>
        /// Next funding applied timestamp
        /// </summary>
        private DateTime? _fundingTime;
        

        public string InstrumentId { get => _instrumentId; set => _instrumentId = value; }
        public double Last { get => _last; set => _last = value; }
        public double LowestAsk { get => _lowestAsk; set => _lowestAsk = value; }
        public double HighestBid { get => _highestBid; set => _highestBid = value; }
        public double ChangePercentage { get => _changePercentage; set => _changePercentage = value; }
        public double BaseVolume { get => _baseVolume; set => _baseVolume = value; }
        public double QuoteVolume { get => _quoteVolume; set => _quoteVolume = value; }
        public double High24h { get => _high24h; set => _high24h = value; }
        public double Low_24h { get => _low_24h; set => _low_24h = value; }
        /// <summary>
        /// Null marks an instrument with no funding, per the field comment. IsValid depends on this
        /// value.
        /// </summary>
        public double? FundingRate { get => _fundingRate; set => _fundingRate = value; }
        public long TimeInSeconds { get => _timeInSeconds; set => _timeInSeconds = value; }
        /// <summary>
        /// Whole seconds in UTC. For example, 1700000000 gives 2023-11-14 22:13:20 UTC. A value
        /// left at 0 gives the Unix epoch.
        /// </summary>
        public DateTime Time => DateTimeOffset.FromUnixTimeSeconds(TimeInSeconds).UtcDateTime;
        public string SymbolId => InstrumentId;
        public DateTime? FundingTime { get => _fundingTime; set => _fundingTime = value; }
        /// <summary>
        /// True only when a funding rate is present. A spot ticker with a null rate therefore
        /// reports invalid even when its prices are filled.
        /// </summary>
        public bool IsValid => FundingRate != null;
    }
}
