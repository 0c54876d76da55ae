namespace TradingPlatform.BusinessLayer;

public enum PingEnum
{
    Connected,
    Disconnected,
    ConnectionFailed,
    Success = Connected,
    OK = Connected,
    /// <summary>The server answers, but its service is down.</summary>
    OutOfService = 100,
    /// <summary>The vendor could not measure the ping.</summary>
    UnableToMeasurePing,
    NoReply,
    Ok = Connected,
    Error = ConnectionFailed,
    Fail = ConnectionFailed,
    Failed = ConnectionFailed,
}
