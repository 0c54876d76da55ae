/*
 * Holds an average value and the count from "tradesAveraged", read from the "avg" and
 * "tradesAveraged" keys.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    internal class CryptoTradeLastAverage
    {
        [DataMember(Name = "avg")]
        public double Average { get; set; }
        [DataMember(Name = "tradesAveraged")]
        public int TradesAveraged { get; set; }
    }
}
