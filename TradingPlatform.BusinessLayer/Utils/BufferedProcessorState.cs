namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>Whether a BufferedProcessor's worker runs (032's browser starts its script queue when it is stopped).</summary>
public enum BufferedProcessorState
{
    Stopped,
    Running,
}
