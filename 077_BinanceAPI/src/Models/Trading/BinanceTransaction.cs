/*
 * Holds a transaction id read from "tranId" as a string.
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading
{
    [DataContract]
    public class BinanceTransaction
    {
        [DataMember(Name = "tranId")]
        public string Id { get; set; }
    }
}
