/*
 * Carries a batch of depth levels for one exchange symbol, together with the RESET flag sent with
 * that batch.
 */
#nullable enable
using Newtonsoft.Json;

namespace 낭;

internal class DepthSnapshot
{
    [JsonProperty("EXCH_SYM")]
    public string SymbolId { get; set; } = null!;

    [JsonProperty("RESET")]
    public bool Reset { get; set; }

    [JsonProperty("LEVELS")]
    public DepthLevel[] Levels { get; set; } = null!;
}
