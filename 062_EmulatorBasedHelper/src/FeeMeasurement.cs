namespace EmulatorBasedHelper;

/// <summary>
/// Says how FeeValue is read.
/// </summary>
public enum FeeMeasurement
{
    None,
    Absolute,        // commission calculated absolutely
    AbsolutePerlot,  // commission calculated absolutely per 1 lot
    Percent          // commission calculated by percent
}
