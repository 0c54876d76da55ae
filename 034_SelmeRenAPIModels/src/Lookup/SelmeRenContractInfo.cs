/*
 * Data contract for a contract's terms: expiry, open interest, call or put text, strike, contract
 * high and low, and a type string.
 */
using System;
using System.Runtime.Serialization;
using SelmeRen.API.Extensions;

namespace SelmeRen.API.Models.Lookup
{
    [DataContract]
    public class SelmeRenContractInfo
    {
        /// <summary>
        /// Expiry is a DateTime, while the streamed market data views carry their times as raw
        /// longs.
        /// </summary>
        [DataMember(Name ="expirydate")]
        public DateTime ExpiryDate { get; set; }
        [DataMember(Name = "openinterest")]
        public double OpenInterest { get; set; }
        /// <summary>
        /// Holds the text sent by the service; SelmeRenOptionType gives the values "Put" and "Call".
        /// </summary>
        [DataMember(Name = "callput")]
        public string CallPut { get; set; }
        [DataMember(Name = "strike")]
        public double Strike { get; set; }
        [DataMember(Name = "contracthigh")]
        public double ContractHigh { get; set; }
        [DataMember(Name = "contractlow")]
        public double ContractLow { get; set; }
        [DataMember(Name = "type")]
        public string Type { get; set; }

        /// <summary>
        /// Shows the expiry, the call or put text and the strike, separated by " | "; open
        /// interest, the high, the low and the type are left out.
        /// </summary>
        public override string ToString() { return $"{ExpiryDate} | {CallPut} | {Strike}"; }
    }
}
