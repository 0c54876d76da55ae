/*
 * Holds the target security of an order request in OrderRequestBase.ToSecurity, using
 * OrderSecurity's CUSIP, Symbol and SecurityType field names.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  public class ToSecurity
  {
    [DataMember]
    public string CUSIP { get; set; }
    [DataMember]
    public string Symbol { get; set; }
    [DataMember]
    public string SecurityType { get; set; }
  }
}
