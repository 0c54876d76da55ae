/*
 * Data-contract model of a user's rebate details; the keys "rebateWorking" and "ifNewUser" map to
 * Is-prefixed flags, which stay false when absent.
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading
{
    [DataContract]
    public class BinanceUserRebatesInfo
    {
        [DataMember(Name = "apiAgentCode")]
        public string ApiAgentCode { get; set; }

        [DataMember(Name = "rebateWorking")]
        public bool IsRebateWorking { get; set; }

        [DataMember(Name = "ifNewUser")]
        public bool IsNewUser { get; set; }

        [DataMember(Name = "referrerId")]
        public long ReferrerId { get; set; }
    }
}
