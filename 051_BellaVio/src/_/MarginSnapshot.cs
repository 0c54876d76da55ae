/*
 * Holds one margin snapshot read from JSON: risk and total margin at initial and maintenance
 * levels, an estimated flag, and optional error text with the symbols involved. Its raw timestamp
 * is exposed as a DateTime.
 */
#nullable enable
using System;
using BellaVio.Internal;
using Newtonsoft.Json;

namespace 낭;

internal class MarginSnapshot
{
    /// <summary>
    /// This is an internal field, but Newtonsoft.Json still fills it because of the JsonProperty
    /// attribute. It stays null when AS_OF_TIME is absent.
    /// </summary>
    [JsonProperty("AS_OF_TIME")]
    internal long? RawAsOfTime;
    [JsonProperty("MARGIN_ERROR")]
    public string? MarginError { get; set; }
    [JsonProperty("ERROR_SYMBOLS")]
    public string? ErrorSymbols { get; set; }
    [JsonProperty("INITIAL_RISK_MARGIN")]
    public double? InitialRiskMargin { get; set; }
    [JsonProperty("MAINTENANCE_RISK_MARGIN")]
    public double? MaintenanceRiskMargin { get; set; }
    [JsonProperty("INITIAL_TOTAL_MARGIN")]
    public double? InitialTotalMargin { get; set; }
    [JsonProperty("MAINTENANCE_TOTAL_MARGIN")]
    public double? MaintenanceTotalMargin { get; set; }
    [JsonProperty("IS_ESTIMATED")]
    public bool IsEstimated { get; set; }

    /// <summary>
    /// Converted by ResponseExtensions.ToDateTime on every read, including when RawAsOfTime is null.
    /// </summary>
    public DateTime AsOfTime => ResponseExtensions.ToDateTime(RawAsOfTime);
}
