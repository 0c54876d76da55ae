/*
 * Immutable record bundling REST and WebSocket endpoints, API keys, JWTs and a testnet flag.
 */
namespace QuaroTro.VendorScaffolding.Credentials
{
    internal record VendorCredentials(
        string Rest, string Ws, string ApiKey, string SecretKey, bool IsTestnet, string ConnectionName, string PublicJWT, string PrivateJWT)
        : IConnectionEndpoints, IApiCredentials
    {
    }
}
