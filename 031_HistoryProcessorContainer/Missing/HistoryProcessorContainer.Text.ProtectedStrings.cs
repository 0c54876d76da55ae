// Hidden-string accessor the guard in src/HistoryProcessorContainer/Core/SignatureIntegrityCheck.cs calls and nothing
// holds: each member returns a marker made from its own name (no text is decoded).
namespace HistoryProcessorContainer.Text;

internal static class ProtectedStrings
{
    internal static string MainFileName() => "{MainFileName}";
    internal static string PlatformThumbprint() => "{PlatformThumbprint}";
    internal static string PublisherThumbprint() => "{PublisherThumbprint}";
    internal static string TrustedNamePart1() => "{TrustedNamePart1}";
    internal static string TrustedNamePart2() => "{TrustedNamePart2}";
    internal static string TrustedNamePart3() => "{TrustedNamePart3}";
    internal static string TrustedNamePart4() => "{TrustedNamePart4}";
}
