using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// Plain result of a call that returns only a code and a message ({"code":200,"msg":"success"}).
/// Base of BinanceError, BinanceOrder and BinanceCancelAllOrdersResult.
/// </summary>
[DataContract]
public class BinanceResult
{
    [DataMember(Name = "code")]
    public int Code { get; set; }

    [DataMember(Name = "msg")]
    public string Message { get; set; }

    public override string ToString() => $"{Code}: {Message}";
}
