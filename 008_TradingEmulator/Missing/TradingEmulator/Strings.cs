// The simulator's texts (Strings) are not in the repository: each is a marker made from its own name.
namespace TradingEmulator.TradingSimulationWithExternalSorce
{
    internal static class Strings
    {
        public const string Vendor = "{Strings.Vendor}";
        public const string VendorNotFound = "{Strings.VendorNotFound}";
        public const string VendorConnected = "{Strings.VendorConnected}";
        public const string Account = "{Strings.Account}";
        public const string Account2 = "{Strings.Account2}";
    }
}
