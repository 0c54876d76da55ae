namespace TradingPlatform.BusinessLayer;

public enum PingEnum
{
    Connected,
    Disconnected,
    ConnectionFailed,
    Success = Connected,
    OK = Connected,
}
