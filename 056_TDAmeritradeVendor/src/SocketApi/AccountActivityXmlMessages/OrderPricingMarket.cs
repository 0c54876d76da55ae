/*
  This class represents the market pricing block in an order
*/


using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
  /// <summary>
  /// Matched by xsi:type "MarketT"; changing this type name breaks reading market pricing.
  /// </summary>
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  [XmlType("MarketT", Namespace = OrderRequestBase.XmlNamespace)]
  public class OrderPricingMarket : OrderPricingBase
  {
    //no added members...
  }
}
