namespace EmulatorBasedHelper;

/// <summary>
/// Says how FeeValue is read.
/// </summary>
public enum FeeMeasurement
{
    None,
    Absolute,        // commission calculated absolutely
    AbsolutePerlot,  // commission calculated absolutely per 1 lot
    Percent,         // commission calculated by percent
    // The names 008's fee calculators use.
    Point = Absolute,
    LotSize = AbsolutePerlot,
    Amount = 100,    // a fixed amount: 008 charges nothing for it
    // 007's simulation controls' names
    Percents = Percent,
    Monetarily = Absolute,
    Points = Point,
    UnitsPerTransaction = AbsolutePerlot,
}
