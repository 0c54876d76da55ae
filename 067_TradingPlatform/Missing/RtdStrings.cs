// The RTD server's message texts (RtdStrings, absent from the repository, like the part's other hidden string
// tables). Their texts are not known here: each accessor returns a marker made from its own name.
namespace TradingPlatform.RTD;

internal static class RtdStrings
{
    public static string EmptySerializedMessage() => "{EmptySerializedMessage}";

    public static string SymbolNotFoundPrefix() => "{SymbolNotFoundPrefix}";

    public static string SymbolNotFoundSuffix() => "{SymbolNotFoundSuffix}";
}
