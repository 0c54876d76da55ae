using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// Reply of a leverage change: the symbol's new leverage and the notional (USDT-M) or quantity
/// (COIN-M) it allows.
/// </summary>
[DataContract]
public class BinanceLeverage
{
    [DataMember(Name = "symbol")]
    public string Symbol { get; set; }

    [DataMember(Name = "leverage")]
    public int Leverage { get; set; }

    [DataMember(Name = "maxNotionalValue")]
    public string MaxNotionalValue { get; set; }

    [DataMember(Name = "maxQty")]
    public string MaxQuantity { get; set; }

    public override string ToString() => $"{Symbol} | x{Leverage}";
}
