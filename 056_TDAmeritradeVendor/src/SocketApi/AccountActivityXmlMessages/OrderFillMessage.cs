/*
This class represents the Order FIll  Message
*/

using System;

using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{

  /// <summary>
  /// Repeats OrderGroupID, ActivityTimestamp and Order from OrderRequestBase without deriving from
  /// it. It drops ToSecurity and adds the fill's contra, settlement and execution blocks plus three
  /// amounts.
  /// </summary>
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  [XmlType(Namespace = OrderRequestBase.XmlNamespace)]
  [XmlRoot(Namespace = OrderRequestBase.XmlNamespace)]
  public class OrderFillMessage
  {
    [DataMember]
    public OrderGroupID OrderGroupID { get; set; }
    [DataMember]
    public DateTime ActivityTimestamp { get; set; }
    [DataMember]
    public Order Order { get; set; }
    [DataMember]
    public ContraInformation ContraInformation { get; set; }
    [DataMember]
    public SettlementInformation SettlementInformation { get; set; }
    [DataMember]
    public ExecutionInformation ExecutionInformation { get; set; }
    /// <summary>
    /// Markup, markdown and trade credit are plain doubles, so an absent element deserializes as 0
    /// rather than null.
    /// </summary>
    [DataMember]
    public double MarkupAmount { get; set; }
    [DataMember]
    public double MarkdownAmount { get; set; }
    [DataMember]
    public double TradeCreditAmount { get; set; }
  }

  /// <summary>
  /// Neither this class nor SettlementInformation sets a DataMember Order, so
  /// DataContractSerializer writes their members alphabetically, while XmlSerializer keeps
  /// declaration order.
  /// </summary>
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  public class ExecutionInformation
  {
    [DataMember]
    public string Type { get; set; } //'REGULAR'
    [DataMember]
    public DateTime Timestamp { get; set; }
    [DataMember]
    public double Quantity { get; set; }
    [DataMember]
    public double ExecutionPrice { get; set; }
    [DataMember]
    public bool AveragePriceIndicator { get; set; }
    [DataMember]
    public double LeavesQuantity { get; set; }
    [DataMember]
    public string ID { get; set; }
    [DataMember]
    public string Exchange { get; set; } //'NYSE'
    [DataMember]
    public string BrokerId { get; set; }
  }

  /// <summary>
  /// Holds only settlement instructions and a date. Date is a DateTime, so the XML value must parse
  /// as an xsd dateTime or deserialization fails.
  /// </summary>
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  public class SettlementInformation
  {
    [DataMember]
    public string Instructions { get; set; } //'NSCC'
    [DataMember]
    public DateTime Date { get; set; }
  }
}
