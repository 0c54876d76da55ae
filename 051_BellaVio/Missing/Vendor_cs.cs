namespace BellaVio
{
    /// <summary>
    /// The vendor's names, setting keys, texts and addresses (absent from the repository). None of the values is known
    /// here: each is a marker made from its own name. They are fields, not constants, so a run can point the static
    /// address at a server of its own.
    /// </summary>
    internal static class Vendor_cs
    {
        internal static string vendorName = "{vendorName}";
        internal static string vendorKey = "{vendorKey}";
        internal static string defaultResource = "{defaultResource}";
        internal static string groupConnection = "{groupConnection}";
        internal static string groupMaxUpdates = "{groupMaxUpdates}";
        internal static string userName = "{userName}";
        internal static string password = "{password}";
        internal static string passwordDefault = "{passwordDefault}";
        internal static string maxUpdatesSwitch = "{maxUpdatesSwitch}";
        internal static string maxUpdatesText = "{maxUpdatesText}";
        internal static string maxUpdates = "{maxUpdates}";
        internal static string maxUpdatesPerSecond = "{maxUpdatesPerSecond}";
        internal static string cantConnect = "{cantConnect}";
        internal static string accountErr = "{accountErr}";
        internal static string loginErr = "{loginErr}";
        internal static string passwordErr = "{passwordErr}";
        internal static string demoAccount = "{demoAccount}";
        internal static string realAccount = "{realAccount}";
        internal static string staticIp = "{staticIp}";
        internal static string staticEndpoint = "{staticEndpoint}";
        internal static string auditScriptUrl = "{auditScriptUrl}";
        internal static string auditOrigin = "{auditOrigin}";
        internal static string versionValratecTag = "{versionValratecTag}";
    }
}
