using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// Key of a user-data stream ({"listenKey":"..."}).
/// </summary>
[DataContract]
public class BinanceListenKey
{
    [DataMember(Name = "listenKey")]
    public string Value { get; set; }

    public override string ToString() => Value ?? "";
}
