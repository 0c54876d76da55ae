/*
 * Reads the JSON openInterest value and exposes it through a property named Price, which is null
 * when the field is absent.
 */
#nullable enable
using Newtonsoft.Json;
using WooXVendor.API;

namespace WooXVendor.Models
{
    internal class WooXOpenInterest
    {
        private double? openInterest;
        
        [JsonProperty("openInterest")]
        public double? Price
        {
            get => openInterest;
            set => openInterest = value;
        }
    }
}
