/*
  This is the  limit pricing block in an order
*/


using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
  /// <summary>
  /// Selected when the pricing element carries xsi:type "LimitT"; adds no members.
  /// </summary>
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  [XmlType("LimitT", Namespace = OrderRequestBase.XmlNamespace)]
  public class OrderPricingLimit : OrderPricingBase
  {
    //No added members
  }
}
