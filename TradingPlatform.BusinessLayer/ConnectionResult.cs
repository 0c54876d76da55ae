using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>How a connect attempt ended, with the vendor's message.</summary>
[ProtoContract]
public partial class ConnectionResult
{
    [ProtoMember(1)]
    public ConnectionResultState State { get; set; }

    [ProtoMember(2)]
    public string Message { get; set; }

    [ProtoMember(3)]
    public string AdditionalInfo { get; set; }

    public bool Success => this.State == ConnectionResultState.Success;

    public static ConnectionResult CreateSuccess(string message = null, string additionalInfo = null)
        => new() { State = ConnectionResultState.Success, Message = message, AdditionalInfo = additionalInfo };

    public static ConnectionResult CreateFail(string message = null, string additionalInfo = null)
        => new() { State = ConnectionResultState.Fail, Message = message, AdditionalInfo = additionalInfo };

    public static ConnectionResult CreateCancelled(string message = null)
        => new() { State = ConnectionResultState.Cancelled, Message = message };

    public override string ToString() => $"{this.State}: {this.Message}";
}
