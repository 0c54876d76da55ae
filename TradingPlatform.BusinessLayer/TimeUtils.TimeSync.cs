namespace TradingPlatform.BusinessLayer;

public sealed partial class TimeUtils
{
    /// <summary>Whether the last check of the computer's clock against the official time failed (the control center then
    /// shows its warning). The core runs no such check, so it never failed.</summary>
    public bool IsSyncFailed { get; private set; }

    /// <summary>The time service's error text of the failed check (none without a check).</summary>
    public string SyncErrorMessage { get; private set; }
}
