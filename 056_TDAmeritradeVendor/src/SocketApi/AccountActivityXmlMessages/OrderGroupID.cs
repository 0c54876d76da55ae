/*
  This class represents the OrderGroupID component in the Order Request structures
*/

using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
  /// <summary>
  /// Identifies the account an order belongs to and is shared by OrderRequestBase and
  /// OrderFillMessage. Branch is the one int field, so a non-numeric branch value in the XML fails
  /// to deserialize.
  /// </summary>
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  public class OrderGroupID
  {
    [DataMember]
    public string Firm { get; set; }
    [DataMember]
    public int Branch { get; set; }
    [DataMember]
    public string ClientKey { get; set; }
    [DataMember]
    public string AccountKey { get; set; }
    [DataMember]
    public string Segment { get; set; } //'Cash'
    [DataMember]
    public string SubAccountType { get; set; }
    [DataMember]
    public string CDDomainID { get; set; }
  }
}
