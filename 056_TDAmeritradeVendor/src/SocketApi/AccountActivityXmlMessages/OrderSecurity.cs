/*
 * Describes the security named in an order through Order.Security, by CUSIP, symbol, type,
 * category and description.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
  /// <summary>
  /// ToSecurity repeats only the CUSIP, Symbol and SecurityType fields of this class.
  /// </summary>
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  public class OrderSecurity
  {
    [DataMember]
    public string CUSIP { get; set; }
    [DataMember]
    public string Symbol { get; set; }
    [DataMember]
    public string SecurityType { get; set; } // 'MUTUALFUND', 'EQUITY' etc
    [DataMember]
    public string SecurityCategory { get; set; } //'MUTFUND', 'NYSESTKs' etc
    [DataMember]
    public string ShortDescription { get; set; }
    [DataMember]
    public string SymbolUnderlying { get; set; } // blank most of time
  }

}
