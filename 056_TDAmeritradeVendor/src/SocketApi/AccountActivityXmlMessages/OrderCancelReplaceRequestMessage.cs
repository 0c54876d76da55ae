/*
  This class represents the Order Cancel/Replace  message request
*/


using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
  /// <summary>
  /// Adds no members to OrderRequestBase. Its XmlRoot names no element, so XmlSerializer uses the
  /// class name as the root element, and that name alone marks the message kind.
  /// </summary>
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  [XmlType(Namespace = OrderRequestBase.XmlNamespace)]
  [XmlRoot(Namespace = OrderRequestBase.XmlNamespace)]
  public class OrderCancelReplaceRequestMessage : OrderRequestBase
  {
  }
}
