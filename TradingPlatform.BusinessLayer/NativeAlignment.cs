namespace TradingPlatform.BusinessLayer;

public enum NativeAlignment
{
    Unknown,
    Left,
    Center,
    Right,
}
