using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>How a connect attempt ended, with the vendor's message.</summary>
[ProtoContract]
public partial class ConnectionResult
{
    [ProtoMember(1)]
    public ConnectionState State { get; set; }

    [ProtoMember(2)]
    public string Message { get; set; }

    [ProtoMember(3)]
    public string AdditionalInfo { get; set; }

    public bool Success => this.State == ConnectionState.Success;

    public static ConnectionResult CreateSuccess(string message = null, string additionalInfo = null)
        => new() { State = ConnectionState.Success, Message = message, AdditionalInfo = additionalInfo };

    public static ConnectionResult CreateFail(string message = null, string additionalInfo = null)
        => new() { State = ConnectionState.Fail, Message = message, AdditionalInfo = additionalInfo };

    public static ConnectionResult CreateCancelled(string message = null)
        => new() { State = ConnectionState.Cancelled, Message = message };

    public override string ToString() => $"{this.State}: {this.Message}";
}
