namespace TradingPlatform.BusinessLayer;

/// <summary>How much a plate's background is dimmed (the trade markers' labels are drawn Dim25, their back
/// at three quarters of its opacity).</summary>
public enum TransparencyType
{
    Dim25
}
