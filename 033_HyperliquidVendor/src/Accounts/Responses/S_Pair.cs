/*
 * Describes one spot pair read from JSON: its name, the integer indexes of the tokens it joins,
 * its own index and a canonical flag.
 */
namespace HyperliquidVendor.Accounts.Responses;

using Newtonsoft.Json;

internal class S_Pair
{
    #region Properties

    [JsonProperty(PropertyName = "name")]
    public string Name { get; set; }
    [JsonProperty(PropertyName = "tokens")]
    public int[] Tokens { get; set; }
    [JsonProperty(PropertyName = "index")]
    public int Index { get; set; }
    [JsonProperty(PropertyName = "isCanonical")]
    public bool IsCanonical { get; set; }

    #endregion
}
