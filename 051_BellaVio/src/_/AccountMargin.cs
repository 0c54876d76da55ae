/*
 * Holds one account's margin record as read by Newtonsoft.Json from upper-case keys. It carries
 * buying power and three separate margin snapshots under the MARGIN_O, MARGIN_OW and MARGIN_OWI
 * keys.
 */
#nullable enable
using Newtonsoft.Json;

namespace 낭;

internal class AccountMargin
{
    [JsonProperty("ACCOUNT")]
    public required string Account { get; set; }
    [JsonProperty("CURRENCY_CODE")]
    public required string Currency { get; set; }
    [JsonProperty("REG_CODE")]
    public string? RegCode { get; set; }
    [JsonProperty("BUYING_POWER")]
    public double? BuyingPower { get; set; }
    /// <summary>
    /// The snapshots start as null! only to satisfy the non-nullable type, and they stay null when
    /// the JSON leaves the key out.
    /// </summary>
    [JsonProperty("MARGIN_O")]
    public MarginSnapshot MarginO { get; set; } = null!;
    [JsonProperty("MARGIN_OW")]
    public MarginSnapshot MarginOW { get; set; } = null!;
    [JsonProperty("MARGIN_OWI")]
    public MarginSnapshot MarginOWI { get; set; } = null!;
}
