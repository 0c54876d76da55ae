/*
 * Reads "tranId" as a long, unlike the string id in BinanceTransaction; ToString prints only the
 * number.
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading
{
    [DataContract]
    public class BinanceTransferResult
    {
        [DataMember(Name = "tranId")]
        public long TransactionId { get; set; }

        public override string ToString()
        {
            return $"{TransactionId}";
        }
    }
}
