using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// One entry of the withdrawal history (/sapi/v1/capital/withdraw/history). ApplyTime is read from the
/// exchange's "yyyy-MM-dd HH:mm:ss" (UTC) text. Status values: BinanceWithdrawStatus.
/// </summary>
[DataContract]
public class BinanceWithdraw
{
    [DataMember(Name = "id")]
    public string Id { get; set; }

    [DataMember(Name = "address")]
    public string Address { get; set; }

    [DataMember(Name = "amount")]
    public decimal Amount { get; set; }

    [DataMember(Name = "applyTime")]
    public DateTime ApplyTime { get; set; }

    [DataMember(Name = "coin")]
    public string Coin { get; set; }

    [DataMember(Name = "network")]
    public string Network { get; set; }

    [DataMember(Name = "status")]
    public string Status { get; set; }

    [DataMember(Name = "transactionFee")]
    public decimal TransactionFee { get; set; }

    [DataMember(Name = "txId")]
    public string TxId { get; set; }

    [DataMember(Name = "info")]
    public string Info { get; set; }

    public override string ToString() => $"{Amount} {Coin} | {Status}";
}
