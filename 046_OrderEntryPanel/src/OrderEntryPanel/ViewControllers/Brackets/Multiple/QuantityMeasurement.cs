namespace OrderEntryPanel.ViewControllers.Brackets.Multiple;

/// <summary>
/// Absolute is a plain quantity; Percentage is a share of the total.
/// </summary>
public enum QuantityMeasurement
{
    Absolute = 0,
    Percentage = 1
}
