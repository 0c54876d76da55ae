/*
 * Data contract types for account activity messages: ContraInformation wraps a single Contra
 * record holding account, sub-account, broker, badge, quantity and report time, each exposed to
 * the serializer through DataMember.
 */
using System;
using System.Runtime.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
    /// <summary>
    /// The data contract serializer only maps elements whose namespace matches this one, so each
    /// type here declares the same value.
    /// </summary>
    [DataContract(Namespace = "urn:xmlns:beb.ameritrade.com")]
    public class ContraInformation
    {
        [DataMember]
        public Contra Contra { get; set; }
    }

    [DataContract(Namespace = "urn:xmlns:beb.ameritrade.com")]
    public class Contra
    {
        [DataMember]
        public string AccountKey { get; set; }
        [DataMember]
        public string SubAccountType { get; set; }
        [DataMember]
        public string Broker { get; set; }
        [DataMember]
        public double Quantity { get; set; }
        [DataMember]
        public string BadgeNumber { get; set; }
        [DataMember]
        public DateTime ReportTime { get; set; }
    }
}
