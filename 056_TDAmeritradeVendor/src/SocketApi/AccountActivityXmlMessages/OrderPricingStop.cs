/*
  This class represnts the portion of an order that is Stop pricing
 */


using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
  /// <summary>
  /// Chosen by xsi:type "StopT"; Stop reads as 0 when its element is absent.
  /// </summary>
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  [XmlType("StopT", Namespace = OrderRequestBase.XmlNamespace)]
  public class OrderPricingStop : OrderPricingBase
  {
    [DataMember]
    public double Stop { get; set; }
  }
}
