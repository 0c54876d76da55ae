/*
  This class represents the OrderEntry Request Message
*/

using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
  /// <summary>
  /// Carries only the inherited OrderRequestBase fields. Under XmlSerializer the type name becomes
  /// the root element name, which is all that sets it apart from the cancel/replace message.
  /// </summary>
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  [XmlType(Namespace = OrderRequestBase.XmlNamespace)]
  [XmlRoot(Namespace = OrderRequestBase.XmlNamespace)]
  public class OrderEntryRequestMessage : OrderRequestBase
  {
  }
}
