// The part's absent credential types, written from their callers (QuaroTro.Connect, VendorCredentials).
namespace QuaroTro.VendorScaffolding.Credentials
{
    internal interface IConnectionEndpoints
    {
        string Rest { get; }
        string Ws { get; }
        bool IsTestnet { get; }
    }

    internal interface IApiCredentials
    {
        string ApiKey { get; }
        string SecretKey { get; }
        string PublicJWT { get; }
        string PrivateJWT { get; }
    }
}

namespace QuaroTro
{
    using global::QuaroTro.VendorScaffolding.Credentials;

    /// <summary>What Connect hands to QuaroTroInternal: the endpoints and keys of one connection.</summary>
    internal class Credentials
    {
        internal VendorCredentials Vendor { get; }
        internal Credentials(VendorCredentials vendor) => Vendor = vendor;
    }

    /// <summary>Builds the demo (testnet) or real (mainnet) credentials. The addresses are settable so a run can point
    /// the vendor at a server of its own; the exchange's own addresses are not in the repository.</summary>
    internal static class VendorCredentialsProvider
    {
        internal static string TestnetRest = "http://127.0.0.1:1";
        internal static string TestnetWs = "ws://127.0.0.1:1";
        internal static string MainnetRest = "http://127.0.0.1:1";
        internal static string MainnetWs = "ws://127.0.0.1:1";

        internal static VendorCredentials CreateTestnet(string apiKey, string secretKey, string name, string publicJwt, string privateJwt)
            => new(TestnetRest, TestnetWs, apiKey, secretKey, true, name, publicJwt, privateJwt);

        internal static VendorCredentials CreateMainnet(string apiKey, string secretKey, string name, string publicJwt, string privateJwt)
            => new(MainnetRest, MainnetWs, apiKey, secretKey, false, name, publicJwt, privateJwt);
    }
}
