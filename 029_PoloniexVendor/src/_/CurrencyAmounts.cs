using Newtonsoft.Json;
using PoloniexVendor.PoloniexAPI.Models;
using System.Collections.Generic;

namespace 낷
{
    /// <summary>
    /// Deserialization goes through the 낷냒 converter rather than the default dictionary handling,
    /// so key and value parsing follow that converter.
    /// </summary>
    [JsonConverter(typeof(낷냒))]
    class CurrencyAmounts : Dictionary<string, double> { }
}
