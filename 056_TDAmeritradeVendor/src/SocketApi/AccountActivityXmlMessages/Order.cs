/*
  This class represents the Order on the account message
*/
using System;

using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages
{
  /// <summary>
  /// The element name comes from the property holding this object; "EquityOrderT" only names the
  /// XML type.
  /// </summary>
  [DataContract(Namespace = OrderRequestBase.XmlNamespace)]
  [XmlType("EquityOrderT", Namespace = OrderRequestBase.XmlNamespace)]
  public class Order
  {
    /// <summary>unique order ID for this specific order instance</summary>
    [DataMember]
    public string OrderKey { get; set; }
    /// <summary>transaction being requested by the client</summary>
    [DataMember]
    public OrderSecurity Security { get; set; }
    [DataMember]
    public OrderPricingBase OrderPricing { get; set; }
    [DataMember]
    public string OrderType { get; set; } // 'Market', 'Limit', 'Stop',
    [DataMember]
    public string OrderDuration { get; set; } //'Day', etc
    /// <summary>
    /// Left at DateTime.MinValue when the element is absent.
    /// </summary>
    [DataMember]
    public DateTime OrderEnteredDateTime { get; set; }
    [DataMember]
    public string OrderInstructions { get; set; } //'Buy', 'Sell', 'SellShort' , BuyToCover
    /// <summary>
    /// An absent element reads as 0, the same as a sent zero; this also holds for ActivationPrice
    /// and NetShortQty.
    /// </summary>
    [DataMember]
    public double OriginalQuantity { get; set; }
    [DataMember]
    public SpecialInstructions SpecialInstructions { get; set; }
    [DataMember]
    public string AmountIndicator { get; set; } // 'Shares'
    /// <summary>
    /// Read as xs:boolean: 'true', 'false', '1' or '0'; any other text fails reading.
    /// </summary>
    [DataMember]
    public bool Discretionary { get; set; }
    [DataMember]
    public string OrderSource { get; set; } //WEB
    [DataMember]
    public bool Solicited { get; set; } //true/false
    [DataMember]
    public string MarketCode { get; set; } //'NASDAQ' , 'NYSE',
    [DataMember]
    public string DeliveryInstructions { get; set; } // 'CASH'
    [DataMember]
    public string Capacity { get; set; } // 'Agency', 'Principal'
    /// <summary>
    /// Kept as text, so the date is never parsed or validated on read.
    /// </summary>
    [DataMember]
    public string GoodTilDate { get; set; }  // a date if order instruction includes 'GTD'
    [DataMember]
    public double ActivationPrice { get; set; }
    [DataMember]
    public double NetShortQty { get; set; }
    [DataMember]
    public string Taxlot { get; set; } //'LIFO', 'FIFO', 'HIFO', 'AverageCost', 'Specific', 'Custom'
    [DataMember]
    public string EnteringDevice { get; set; } //'WEB'
  }
}
