namespace OrderEntryPanel.ViewControllers.Brackets.Multiple;

/// <summary>
/// Absolute is a plain quantity; Percentage is a share of the total.
/// </summary>
public enum QuantityMeasurement
{
    Absolute = 0,
    Quantity = Absolute, // the brackets group's name for a plain quantity
    Percentage = 1
}
