namespace 냶;

/// <summary>
/// The endpoints of a connection: the public data connection (낿(name)), the keyed connection to the real exchange
/// (낿(key, secret, name)) or to its test environment (낒(key, secret, name)). The exchange's addresses lie in the
/// part's hidden strings and this class is not in the repository: they are markers made from the accessors' names;
/// the connection's "REST URL" and "WS URL" settings give the addresses a run uses.
/// </summary>
internal static class 냶넏
{
    internal static 냎.VendorConnectionInfo 낿(string connectionName)
        => new("{냶넏.낿.Rest}", "{냶넏.낿.Ws}", null, null, false, connectionName);

    internal static 냎.VendorConnectionInfo 낿(string apiKey, string secretKey, string connectionName)
        => new("{냶넏.낿.Rest}", "{냶넏.낿.Ws}", apiKey, secretKey, false, connectionName);

    internal static 냎.VendorConnectionInfo 낒(string apiKey, string secretKey, string connectionName)
        => new("{냶넏.낒.Rest}", "{냶넏.낒.Ws}", apiKey, secretKey, true, connectionName);
}
