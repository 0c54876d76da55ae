using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// An OCO order list: its id, status and the orders it holds ("orders" gives their ids,
/// "orderReports" the full orders).
/// </summary>
[DataContract]
public class BinanceOCO
{
    [DataMember(Name = "orderListId")]
    public long OrderListId { get; set; }

    [DataMember(Name = "contingencyType")]
    public string ContingencyType { get; set; }

    [DataMember(Name = "listStatusType")]
    public string ListStatusType { get; set; }

    [DataMember(Name = "listOrderStatus")]
    public string ListOrderStatus { get; set; }

    [DataMember(Name = "listClientOrderId")]
    public string ListClientOrderId { get; set; }

    [DataMember(Name = "transactionTime")]
    public long TransactionTime { get; set; }

    [DataMember(Name = "symbol")]
    public string Symbol { get; set; }

    [DataMember(Name = "orders")]
    public BinanceOrder[] Orders { get; set; }

    [DataMember(Name = "orderReports")]
    public BinanceOrder[] OrderReports { get; set; }

    public override string ToString() => $"{Symbol} | {OrderListId} | {ListOrderStatus}";
}
