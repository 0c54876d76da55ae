/*
 * Maps an indicator request by label, with a provisional-values flag and a bar limit, onto the
 * JSON keys shown.
 */
#nullable enable
using Newtonsoft.Json;

namespace 낭;

internal class IndicatorSubscription
{
    [JsonProperty("IND_LABEL")]
    public string IndicatorLabel { get; set; } = null!;
    [JsonProperty("WANTS_PROVISIONAL")]
    public bool WantsProvisional { get; set; }
    [JsonProperty("MAX_BARS")]
    public long MaxBars { get; set; }
}
