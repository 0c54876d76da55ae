using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// The "a" part of a futures ACCOUNT_UPDATE: why it happened ("m"), the changed balances and positions.
/// </summary>
[DataContract]
public class BinanceFuturesAccountUpdateData
{
    [DataMember(Name = "m")]
    public string Reason { get; set; }

    [DataMember(Name = "B")]
    public BinanceAccountBalance[] Balances { get; set; } = [];

    [DataMember(Name = "P")]
    public BinancePosition[] Positions { get; set; } = [];

    public override string ToString() => $"{Reason} | {Balances?.Length} balances | {Positions?.Length} positions";
}
