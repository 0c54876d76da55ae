namespace TradingPlatform.BusinessLayer;

/// <summary>Where a volume analysis calculation stands (the names callers use for the same stage are aliases).</summary>
public enum VolumeAnalysisCalculationState
{
    Waiting,
    LoadingData,
    Processing,
    Finished,
    Error,
    Loading = LoadingData,
    Loaded = Finished,
    Completed = Finished,
}
