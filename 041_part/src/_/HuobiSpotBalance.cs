/*
 * Newtonsoft.Json fills one balance entry from "currency", "type" and "balance"; Balance is a
 * double and Currency may be null.
 */
#nullable  enable

using Newtonsoft.Json;

namespace 낰;

class HuobiSpotBalance
{
    #region Properties & indexers

    [JsonProperty("currency")]
    public string? Currency { get; set; }

    [JsonProperty("type")]
    public HuobiBalanceType Type { get; set; }

    [JsonProperty("balance")]
    public double Balance { get; set; }

    #endregion
}
