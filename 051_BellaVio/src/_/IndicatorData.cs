/*
 * Holds a run of indicator values for one label starting at FromIndex, with an optional array of
 * raw long dates.
 */
#nullable enable
using Newtonsoft.Json;

namespace 낭;

internal class IndicatorData
{
    [JsonProperty("IND_LABEL")]
    public string IndicatorLabel { get; set; } = null!;
    [JsonProperty("FROM_INDEX")]
    public long FromIndex { get; set; }
    [JsonProperty("VALUES")]
    public double[] Values { get; set; } = null!;
    [JsonProperty("DATES")]
    public long[]? Dates { get; set; }
}
