// Stand-in for the localized-text holder Loc the alerts manager names: its texts are absent from the repository, so each
// member is a marker made from its own name (nothing is decoded).
namespace TradingPlatform.PresentationLayer.CustomActions
{
    internal static class Loc
    {
        public const string _AutoOpenAlertsLog = "{Loc._AutoOpenAlertsLog}";
        public const string _Alerts = "{Loc._Alerts}";
        public const string AlertMonitors = "{Loc.AlertMonitors}";
    }
}
