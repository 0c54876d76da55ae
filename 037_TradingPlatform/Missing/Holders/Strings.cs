// Stand-in for the hidden string table Strings: its texts are absent from the repository, so each member returns a marker
// made from its own name (nothing is decoded).
namespace TradingPlatform.PresentationLayer
{
    internal static class Strings
    {
        public const string AppInitialization = "{Strings.AppInitialization}";
        public const string ApplicationWasSuccessfullyInitialize = "{Strings.ApplicationWasSuccessfullyInitialize}";
        public const string AutoUpdate = "{Strings.AutoUpdate}";
        public const string CancelAllOrdersCaption = "{Strings.CancelAllOrdersCaption}";
        public const string ClearCacheConfirmation = "{Strings.ClearCacheConfirmation}";
        public const string ClearingTemporatyDirectories = "{Strings.ClearingTemporatyDirectories}";
        public const string ClosePositionsCaption = "{Strings.ClosePositionsCaption}";
        public const string ConnectionClosed = "{Strings.ConnectionClosed}";
        public const string ConnectionCompletedError = "{Strings.ConnectionCompletedError}";
        public const string ConnectionFailed = "{Strings.ConnectionFailed}";
        public const string FlattenCaption = "{Strings.FlattenCaption}";
        public const string LockTerminalHotkeyErrorEx = "{Strings.LockTerminalHotkeyErrorEx}";
        public const string NotReady = "{Strings.NotReady}";
        public const string Preparing = "{Strings.Preparing}";
        public const string SavingUIState = "{Strings.SavingUIState}";
        public static string Separator() => "{Separator}";
        public const string Started = "{Strings.Started}";
        public const string TemporatyDirectoriesCleared = "{Strings.TemporatyDirectoriesCleared}";
        public const string ToggleTradingApplicationHotkeyErrorEx = "{Strings.ToggleTradingApplicationHotkeyErrorEx}";
        public const string UIStateSaved = "{Strings.UIStateSaved}";
        public const string Version = "{Strings.Version}";
        public const string WorkspaceLoadingError = "{Strings.WorkspaceLoadingError}";
        public static string 냶낣() => "{냶낣}";
        public static string 냶낭() => "{냶낭}";
        public static string 냶낰() => "{냶낰}";
        public static string 냶냎() => "{냶냎}";
        public static string 냶냬() => "{냶냬}";
        public static string 냶냯() => "{냶냯}";
        public static string 냶냶() => "{냶냶}";
        public static string 냶넌() => "{냶넌}";
        public static string 넍() => "{넍}";
    }
}
