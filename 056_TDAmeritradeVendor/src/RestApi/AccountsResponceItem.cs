/*
 * Wraps one account in the shape of one item of the accounts response array.
 */
using System.Text.Json.Serialization;

namespace TDAmeritradeVendor.RestApi
{
    public class AccountsResponceItem
    {
        [JsonPropertyName("SecuritiesAccount")] 
        public SecuritiesAccount SecuritiesAccount { get; set; }
    }
}
