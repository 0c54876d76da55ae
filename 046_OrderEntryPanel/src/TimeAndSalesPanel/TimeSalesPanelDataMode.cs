namespace TimeAndSalesPanel;

/// <summary>
/// RealTime is the first member, so an unset mode reads as real time.
/// </summary>
public enum TimeSalesPanelDataMode
{
    /// <summary>
    /// Time and sales panel is in real time
    /// </summary>
    RealTime,

    /// <summary>
    /// Time and sales panel is in history mode
    /// </summary>
    History

}
