/*
 * Holds the fields shared by order entry and cancel/replace requests, plus the namespace constant
 * that the DataContract attributes of these message types use.
 */
using System;

using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
  public class OrderRequestBase
  {
    public const string XmlNamespace = "urn:xmlns:beb.ameritrade.com";

    [DataMember]
    public OrderGroupID OrderGroupID { get; set; }
    [DataMember]
    public DateTime ActivityTimestamp { get; set;} //yyyy-MM-ddTHH:mm:ss
    [DataMember]
    public Order Order { get; set; }
    [DataMember]
    public ToSecurity ToSecurity { get; set; }
  }
}
