using System.ComponentModel;

namespace TradingPlatform.BusinessLayer;

/// <summary>The state of a history task (import, export, removal). Callers name the running and finished states
/// differently; those names are the same values.</summary>
public enum HistoryTaskStateEnum
{
    [Description("Ready")]
    Ready,
    [Description("Loading")]
    Loading,
    /// <summary>A batch is being written to the receiver.</summary>
    [Description("Processing")]
    Processing,
    [Description("Cancelled")]
    Cancelled,
    [Description("Done")]
    Done,

    Running = Loading,
    Downloading = Loading,
    Completed = Done,
    IsFinished = Done,
}
