// Stand-in for the localized-text holder NCore: its texts are absent from the repository, so each member is a marker
// made from its own name (nothing is decoded).
namespace TradingPlatform.PresentationLayer
{
    internal static class NCore
    {
        internal static class ForCurrentVersion
        {
            public const string ErrorCannotDeleteBuildInTheme = "{NCore.ForCurrentVersion.ErrorCannotDeleteBuildInTheme}";
            public const string NativeTraderReportsHistoryViewId = "{NCore.ForCurrentVersion.NativeTraderReportsHistoryViewId}";
        }
    }
}
