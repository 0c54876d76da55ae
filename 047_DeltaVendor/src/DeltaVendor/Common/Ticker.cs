/*
 * Snapshot of one symbol's market statistics as mapped from JSON. It holds session prices, size,
 * mark price and basis, open interest, funding rate, spot price, volume, turnover, a price band,
 * best quotes and option greeks, plus a raw timestamp that Time converts through TimeHelper on
 * each read. Every numeric property is nullable, so a field missing from the payload stays null
 * instead of reading as zero. The nested band, quote and greeks objects stay null when their JSON
 * objects are missing.
 */
using System;
using System.Text.Json.Serialization;
using DeltaVendor.API.Entities;

namespace DeltaVendor.Common;

internal class Ticker
{
    private double? _open;
    [JsonPropertyName("open")]
    public double? Open { get => _open; set => _open = value; }

    private double? _high;
    [JsonPropertyName("high")]
    public double? High { get => _high; set => _high = value; }

    private double? _low;
    [JsonPropertyName("low")]
    public double? Low { get => _low; set => _low = value; }

    private double? _close;
    [JsonPropertyName("close")]
    public double? Close { get => _close; set => _close = value; }

    private double? _size;
    [JsonPropertyName("size")]
    public double? Size { get => _size; set => _size = value; }

    private double? _markPrice;
    [JsonPropertyName("mark_price")]
    public double? MarkPrice { get => _markPrice; set => _markPrice = value; }

    private double? _markBasis;
    [JsonPropertyName("mark_basis")]
    public double? MarkBasis { get => _markBasis; set => _markBasis = value; }

    /// <summary>
    /// Mapped from the short key oi rather than a spelled-out name.
    /// </summary>
    private double? _openInterest;
    [JsonPropertyName("oi")]
    public double? OpenInterest { get => _openInterest; set => _openInterest = value; }

    private double? _fundingRate;
    [JsonPropertyName("funding_rate")]
    public double? FundingRate { get => _fundingRate; set => _fundingRate = value; }

    private double? _spotIndexPrice;
    [JsonPropertyName("spot_price")]
    public double? SpotIndexPrice { get => _spotIndexPrice; set => _spotIndexPrice = value; }

    private double? _volume;
    [JsonPropertyName("volume")]
    public double? Volume { get => _volume; set => _volume = value; }

    private double? _turnover;
    [JsonPropertyName("turnover")]
    public double? Turnover { get => _turnover; set => _turnover = value; }

    /// <summary>
    /// Nested band limits. Both bounds are nullable, so one side can be known without the other.
    /// </summary>
    private PriceBand _priceLimits;
    [JsonPropertyName("price_band")]
    public PriceBand PriceLimits { get => _priceLimits; set => _priceLimits = value; }

    /// <summary>
    /// Typed as DeltaQuote so its sizes come from ask_size and bid_size. If this object is read
    /// through the QuoteUpdate type, AskQty and BidQty return the base fields instead.
    /// </summary>
    private DeltaQuote _quote;
    [JsonPropertyName("quotes")]
    public DeltaQuote Quote { get => _quote; set => _quote = value; }

    /// <summary>
    /// Per-option sensitivities. This stays null when the greeks object is absent, so reading its
    /// members needs a null check first.
    /// </summary>
    private OptionGreeks _greeks;
    [JsonPropertyName("greeks")]
    public OptionGreeks Greeks { get => _greeks; set => _greeks = value; }

    [JsonPropertyName("timestamp")]
    public long Timestamp;
    public DateTime Time => TimeHelper.FromTimestamp(Timestamp);

    internal sealed class PriceBand
    {
        private double? _lower;
        [JsonPropertyName("lower_limit")]
        public double? Lower { get => _lower; set => _lower = value; }

        private double? _upper;
        [JsonPropertyName("upper_limit")]
        public double? Upper { get => _upper; set => _upper = value; }
    }

    internal sealed class OptionGreeks
    {
        private double? _delta;
        [JsonPropertyName("delta")]
        public double? Delta { get => _delta; set => _delta = value; }

        private double? _gamma;
        [JsonPropertyName("gamma")]
        public double? Gamma { get => _gamma; set => _gamma = value; }

        private double? _rho;
        [JsonPropertyName("rho")]
        public double? Rho { get => _rho; set => _rho = value; }

        private double? _theta;
        [JsonPropertyName("theta")]
        public double? Theta { get => _theta; set => _theta = value; }

        private double? _vega;
        [JsonPropertyName("vega")]
        public double? Vega { get => _vega; set => _vega = value; }
    }
}
