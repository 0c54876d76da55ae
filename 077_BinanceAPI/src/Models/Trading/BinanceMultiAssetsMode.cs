using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// USDT-M multi-assets mode: true when several assets back the margin.
/// </summary>
[DataContract]
public class BinanceMultiAssetsMode
{
    [DataMember(Name = "multiAssetsMargin")]
    public bool IsMultiAssetsMargin { get; set; }

    public override string ToString() => IsMultiAssetsMargin ? "Multi-assets" : "Single-asset";
}
