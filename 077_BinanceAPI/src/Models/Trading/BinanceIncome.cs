using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// One entry of the futures income history (realized PnL, funding fee, commission, transfer...).
/// </summary>
[DataContract]
public class BinanceIncome
{
    [DataMember(Name = "symbol")]
    public string Symbol { get; set; }

    [DataMember(Name = "incomeType")]
    public string Type { get; set; }

    [DataMember(Name = "income")]
    public decimal Amount { get; set; }

    [DataMember(Name = "asset")]
    public string Asset { get; set; }

    [DataMember(Name = "info")]
    public string Info { get; set; }

    [DataMember(Name = "time")]
    public long Time { get; set; }

    [DataMember(Name = "tranId")]
    public long TransactionId { get; set; }

    [DataMember(Name = "tradeId")]
    public string TradeId { get; set; }

    public override string ToString() => $"{Type} | {Amount} {Asset} | {Symbol}";
}
