using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// The leverage brackets of one symbol (USDT-M) or pair (COIN-M).
/// </summary>
[DataContract]
public class BinanceLeverageInfo
{
    [DataMember(Name = "symbol")]
    public string Symbol { get; set; }

    /// <summary>COIN-M replies name the pair instead of the symbol.</summary>
    [DataMember(Name = "pair")]
    private string Pair { set => Symbol ??= value; }

    [DataMember(Name = "brackets")]
    public BinanceLeverageBracket[] Brackets { get; set; }

    public override string ToString() => $"{Symbol} | {Brackets?.Length} brackets";
}
