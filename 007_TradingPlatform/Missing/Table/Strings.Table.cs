namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>The members of the string holder the table plugin and the row actions use (texts absent): markers.</summary>
    internal static partial class Strings
    {
        public const string Appearance = "{Strings.Appearance}";
        public const string BroadcastTableRTD = "{Strings.BroadcastTableRTD}";
        public const string BroadcastTableRTDTitle = "{Strings.BroadcastTableRTDTitle}";
        public const string CellArgumentsStart = "{Strings.CellArgumentsStart}";
        public const string CellDelimiter = "{Strings.CellDelimiter}";
        public const string CellEndPostfix = "{Strings.CellEndPostfix}";
        public const string CellStartPrefix = "{Strings.CellStartPrefix}";
        public const string CopyTableRTDFormula = "{Strings.CopyTableRTDFormula}";
        public static string GetRTDFunctionName() => "{Strings.GetRTDFunctionName}";
        public const string MenuPanelTitle = "{Strings.MenuPanelTitle}";
        public const string NL = "{Strings.NL}";
        public const string Quota = "{Strings.Quota}";
        public const string RTDEmptyArgument = "{Strings.RTDEmptyArgument}";
        public const string RTDFirstArgument = "{Strings.RTDFirstArgument}";
        public const string RowSeparator = "{Strings.RowSeparator}";
        public const string Tab = "{Strings.Tab}";
        public const string TablePluginCopyLog = "{Strings.TablePluginCopyLog}";
    }
}
