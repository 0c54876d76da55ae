/*
 * Extends the inherited account fields with the JSON "list" array of balances, which may be null.
 */
#nullable  enable

using HuobiGlobalFullVendor.API;
using System.Net.Http;
using Newtonsoft.Json;

namespace 낣;

class HuobiSpotAccountBalances : 낰.HuobiSpotAccount
{
    #region Properties & indexers

    [JsonProperty("list")]
    public 낰.HuobiSpotBalance[]? List { get; set; }

    #endregion
}
