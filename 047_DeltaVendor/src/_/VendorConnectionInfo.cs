// ReSharper disable once CheckNamespace, IdentifierTypo, InconsistentNaming
namespace 냎
{
    /// <summary>
    /// Carries endpoints, credentials, environment flag and connection name for the inner vendor.
    /// </summary>
    internal record VendorConnectionInfo(
        string Rest, string Ws, string ApiKey, string SecretKey,
        bool IsTestnet,
        string ConnectionName
    ) : 냶.IDeltaConnectionEndpoints, 냶.IDeltaApiCredentials;
}
