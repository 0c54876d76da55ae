namespace EmulatorBasedHelper;

/// <summary>
/// Says what happens to an open position at clearing.
/// </summary>
public enum ClearingType
{
    None,
    Close,
    Swap,
    Delivery,
    // The names 008's clearing managers use.
    Cash = None,
    VariationMargin = Close,
    FutureDelivered = Delivery,
}
