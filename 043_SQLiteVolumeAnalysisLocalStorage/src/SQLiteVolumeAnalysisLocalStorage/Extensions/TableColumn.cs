namespace SQLiteVolumeAnalysisLocalStorage.Extensions;

/// <summary>SQLite column type names SQLiteConnectionExtensions gives CreateTable and AddTableColumn.</summary>
internal static class TableColumn
{
    internal const string INTEGER = "INTEGER";
    internal const string BIGINT = "BIGINT";
    internal const string REAL = "REAL";
    internal const string TEXT = "TEXT";
    internal const string BOOLEAN = "BOOLEAN";
}
