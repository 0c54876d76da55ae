namespace TimeAndSalesPanel;

/// <summary>
/// Loading state of the embedded trade tape; Initial is the first member and so the default value.
/// </summary>
public enum TimeSalesEmbeddedState
{
    /// <summary>
    /// Value indicating that the initial state
    /// </summary>
    Initial,

    /// <summary>
    /// Value indicating that the data is successfully loaded
    /// </summary>
    Loaded,

    /// <summary>
    /// Value indicating that the data loading in progress
    /// </summary>
    Loading,
}
