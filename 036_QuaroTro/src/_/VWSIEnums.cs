/*
 * Chart resolutions and the connection states a stream moves through.
 */
using System.Text.Json.Serialization;

namespace 냂;

/// Chart bar resolutions, valued in minutes.
internal enum ChartResolution
{
    Minute1 = 1,
    Minute5 = 5,
    Minute15 = 15,
    Minute30 = 30,
    Hour1 = 60,
    /// <summary>
    /// Four hours is 4 × 60 = 240 minutes.
    /// </summary>
    Hour4 = 240,
    /// <summary>
    /// One day is 24 × 60 = 1440 minutes.
    /// </summary>
    Day1 = 1440
}

internal enum StreamState
{
    /// <summary>
    /// None is 0, the default value before any connection attempt sets a state.
    /// </summary>
    None = 0,
    Connecting = 1,
    Connected = 2,
    Disconnected = 3
}
