namespace EmulatorBasedHelper;

/// <summary>
/// Says the order in which prices inside a bar are walked.
/// </summary>
public enum EveryPriceInsideBarDirection
{
    ByBarDirection,
    FromHighToLow,
    FromLowToHigh,
}
