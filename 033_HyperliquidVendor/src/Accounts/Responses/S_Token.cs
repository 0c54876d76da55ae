/*
 * Describes one spot token read from JSON: its name, two decimal counts, index, token id and
 * canonical flag.
 */
namespace HyperliquidVendor.Accounts.Responses;

using Newtonsoft.Json;

internal class S_Token
{
    #region Properties

    [JsonProperty(PropertyName = "name")]
    public string Name { get; set; }

    /// <summary>
    /// Decimals is read from the szDecimals key.
    /// </summary>
    [JsonProperty(PropertyName = "szDecimals")]
    public int Decimals { get; set; }
    [JsonProperty(PropertyName = "weiDecimals")]
    public int WeiDecimals { get; set; }
    [JsonProperty(PropertyName = "index")]
    public int Index { get; set; }
    [JsonProperty(PropertyName = "tokenId")]
    public string TokenId { get; set; }
    [JsonProperty(PropertyName = "isCanonical")]
    public bool IsCanonical { get; set; }

    #endregion
}
