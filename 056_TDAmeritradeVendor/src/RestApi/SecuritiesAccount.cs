/*
 * Describes one account as parsed from the accounts response: identity, trading flags, held
 * positions and three balance snapshots. GetAccounts returns these after unwrapping each response
 * item.
 */
using System.Text.Json.Serialization;

namespace TDAmeritradeVendor.RestApi
{
    public class SecuritiesAccount
    {
        [JsonPropertyName("type")]                  public string             type                  { get; set; }
        [JsonPropertyName("accountId")]             public string             accountId             { get; set; }
        [JsonPropertyName("roundTrips")]            public int                roundTrips            { get; set; }
        [JsonPropertyName("isDayTrader")]           public bool               isDayTrader           { get; set; }
        [JsonPropertyName("isClosingOnlyRestricted")]public bool              isClosingOnlyRestricted { get; set; }
        /// <summary>
        /// Null when the key is absent, not an empty array.
        /// </summary>
        [JsonPropertyName("positions")]             public AmeritradePosition[] positions             { get; set; }
        [JsonPropertyName("initialBalances")]       public InitialBalances    initialBalances       { get; set; }
        [JsonPropertyName("currentBalances")]       public CurrentBalances    currentBalances       { get; set; }
        /// <summary>
        /// Projected balances reuse the CurrentBalances type, so both share one shape, unlike
        /// initialBalances.
        /// </summary>
        [JsonPropertyName("projectedBalances")]     public CurrentBalances    projectedBalances     { get; set; }
    }
}
