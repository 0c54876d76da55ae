/*
 * Maps one order update: the order itself, a status string, and a status timestamp read as a
 * 64-bit integer, each bound by its JsonProperty name.
 */
namespace HyperliquidVendor.Accounts.Responses;

using Newtonsoft.Json;

internal class HyperliquitOrderUpdatesResponse
{
    #region Properties

    [JsonProperty(PropertyName = "order")]
    public HyperliquidOrder Order { get; set; }
    [JsonProperty(PropertyName = "status")]
    public string Status { get; set; }
    [JsonProperty(PropertyName = "statusTimestamp")]
    public long StatusTimestamp { get; set; }

    #endregion
}
