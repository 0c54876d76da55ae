/*
 * Wraps the JSON balances object as a dictionary from each of its keys to a WooXBalance; Balances
 * stays null when the field is absent.
 */
#nullable enable
using System.Collections.Generic;
using Newtonsoft.Json;
using WooXVendor.Models.Private;
using WooXVendor.API;

namespace WooXVendor.Models
{
    internal class WooXBalances
    {
        private IDictionary<string, WooXBalance>? balances;
        
        [JsonProperty("balances")]
        public IDictionary<string, WooXBalance>? Balances
        {
            get => balances;
            set => balances = value;
        }
    }
}
