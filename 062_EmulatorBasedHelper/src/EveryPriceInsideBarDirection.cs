namespace EmulatorBasedHelper;

/// <summary>
/// Says the order in which prices inside a bar are walked.
/// </summary>
public enum EveryPriceInsideBarDirection
{
    ByBarDirection,
    FromHighToLow,
    FromLowToHigh,
    Auto = ByBarDirection, // the names 007's quote builders use
    Up = FromLowToHigh,
    Down = FromHighToLow,
    ByBarType = ByBarDirection, // the names 007's every-price quote makers use
    DownUpDown = FromLowToHigh,
    UpDownUp = FromHighToLow,
    // 007's simulation controls' names
    UpDown = 10,
    DownUp = 11,
    Random = 12,
}
