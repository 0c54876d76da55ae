/*
 * One price bar with open, high, low, close and an optional volume. It is timed in Unix seconds,
 * which Time converts to UTC on each read, so a UnixTime of 3600 gives one hour past the Unix
 * epoch.
 */
using System;
using System.Text.Json.Serialization;

namespace DeltaVendor.Common;

internal class OhlcBar
{
    [JsonPropertyName("time")]
    public long UnixTime;

    public DateTime Time => DateTimeOffset.FromUnixTimeSeconds(UnixTime).UtcDateTime;

    private double _open;
    [JsonPropertyName("open")]
    public double Open { get => _open; set => _open = value; }

    private double _high;
    [JsonPropertyName("high")]
    public double High { get => _high; set => _high = value; }

    private double _low;
    [JsonPropertyName("low")]
    public double Low { get => _low; set => _low = value; }

    private double _close;
    [JsonPropertyName("close")]
    public double Close { get => _close; set => _close = value; }

    private double? _volume;
    [JsonPropertyName("volume")]
    public double? Volume { get => _volume; set => _volume = value; }
}
