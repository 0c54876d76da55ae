// The symbol is the part's instrument info (src/Unbroken/WooXVendor/ClientGetHostSymbolInfoData.cs), under the name the
// connector and vendors use; its type is the part's symbol type enum. The names it reads and the repository lacks are
// written here: the type prefixes of the exchange's instrument names (SPOT_BTC_USDT, PERP_BTC_USDT), the enum, and the
// name parts of its Name, which nothing calls (markers of their own names).
global using WooXSymbol = Unbroken.WooXVendor.ClientGetHostSymbolInfoData;
global using WooXSymbolType = Unbroken.WooXVendor.SymbolType;

namespace Unbroken.WooXVendor
{
    internal static class QueryTypeName
    {
        internal const string SPOT = "SPOT";
        internal const string PERP_FUTURES = "PERP";
    }

    internal enum SymbolType
    {
        UNKNOWN,
        Crypto,
        Futures
    }

    internal static class Constants
    {
        internal const string NameSeparator = "{NameSeparator}";
        internal const string NameFuturesSuffix = "{NameFuturesSuffix}";
    }
}
