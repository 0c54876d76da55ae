namespace TradingPlatform.BusinessLayer.HistoryGenerators;

/// <summary>Texts of the errors a generated (emulated) connection reports.</summary>
public static class ConnectionMessages
{
    public const string BadSnapshotData = "Bad snapshot data";
}
