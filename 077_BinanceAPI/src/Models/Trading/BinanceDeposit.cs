using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// One entry of the deposit history (/sapi/v1/capital/deposit/hisrec). Status values: BinanceDepositStatus.
/// </summary>
[DataContract]
public class BinanceDeposit
{
    [DataMember(Name = "address")]
    public string Address { get; set; }

    [DataMember(Name = "amount")]
    public decimal Amount { get; set; }

    [DataMember(Name = "coin")]
    public string Coin { get; set; }

    [DataMember(Name = "network")]
    public string Network { get; set; }

    [DataMember(Name = "insertTime")]
    public long InsertTime { get; set; }

    [DataMember(Name = "status")]
    public string Status { get; set; }

    [DataMember(Name = "txId")]
    public string TxId { get; set; }

    public override string ToString() => $"{Amount} {Coin} | {Status}";
}
