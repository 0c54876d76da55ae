namespace EmulatorBasedHelper;

/// <summary>
/// Says what happens to an open position at clearing.
/// </summary>
public enum ClearingType
{
    None,
    Close,
    Swap,
    Delivery
}
