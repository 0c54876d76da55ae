using Newtonsoft.Json;
using PoloniexVendor.PoloniexAPI.Models;
using System.Collections.Generic;

namespace 낷
{
    /// <summary>
    /// Deserialization goes through the KeyValuePairElementConverter converter rather than the default dictionary handling,
    /// so key and value parsing follow that converter.
    /// </summary>
    [JsonConverter(typeof(KeyValuePairElementConverter))]
    class CurrencyAmounts : Dictionary<string, double> { }
}
