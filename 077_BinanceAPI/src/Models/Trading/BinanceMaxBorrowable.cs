using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// How much of an asset can still be borrowed now (Amount) and the account's limit (Limit).
/// </summary>
[DataContract]
public class BinanceMaxBorrowable
{
    [DataMember(Name = "amount")]
    public decimal Amount { get; set; }

    [DataMember(Name = "borrowLimit")]
    public decimal Limit { get; set; }

    public override string ToString() => $"{Amount} / {Limit}";
}
