/*
  This class repesents the OrderPricing block
*/

using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
  /// <summary>
  /// XmlInclude lets XmlSerializer read and write Order.OrderPricing as any of the three
  /// subclasses, tagged by xsi:type with their LimitT, MarketT or StopT names. Only
  /// OrderPricingStop adds a field, so Limit lives here.
  /// </summary>
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  [XmlType("OrderPricing")]
  [XmlInclude(typeof(OrderPricingMarket)), XmlInclude(typeof(OrderPricingLimit)), XmlInclude(typeof(OrderPricingStop))]
  public class OrderPricingBase
  {
    [DataMember]
    public double Last { get; set; }
    [DataMember]
    public double Ask { get; set; }
    [DataMember]
    public double Bid { get; set; }
    [DataMember]
    public double Limit { get; set; }
    [DataMember]
    public string Method { get; set; } // 'Last', 'Ask', 'Bid'
    [DataMember]
    public double Amount { get; set; }
  }
}
