/*
 * Data contract for one option chain entry: the contract symbol and exchange, its root, and its
 * contract terms.
 */
using SelmeRen.API.Extensions;
using System.Runtime.Serialization;

namespace SelmeRen.API.Models.Lookup
{
    [DataContract]
    public class SelmeRenOptionChainItem
    {
        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }
        [DataMember(Name = "root")]
        public SelmeRenRoot Root { get; set; }
        [DataMember(Name = "contract")]
        public SelmeRenContractInfo ContractInfo { get; set; }
        [DataMember(Name = "exchange")]
        public string Exchange { get; set; }

        /// <summary>
        /// Joins Symbol and Exchange with " | "; a null part prints as empty text.
        /// </summary>
        public override string ToString()
        {
            return Symbol + " | " + Exchange;
        }
    }
}
