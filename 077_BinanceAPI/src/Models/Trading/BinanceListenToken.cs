using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// Token of a margin user-data stream ({"token":"...","expirationTime":ms}).
/// </summary>
[DataContract]
public class BinanceListenToken
{
    [DataMember(Name = "token")]
    public string Token { get; set; }

    [DataMember(Name = "expirationTime")]
    public long ExpirationTime { get; set; }

    public override string ToString() => Token ?? "";
}
