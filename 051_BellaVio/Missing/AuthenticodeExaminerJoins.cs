using System.Reflection;

// The public vendor's static constructor calls its integrity guards under these names; they are the part's own
// guards 낒.SignatureVerifier (Authenticode signature, ends the program when it fails) and 낒.AssemblyVerifier (same
// product and version, ends the program when it fails).
namespace AuthenticodeExaminer
{
    internal static class CodeSign
    {
        internal static void ForceLoadFile(string path) => 낒.SignatureVerifier.Verify(path);
    }

    internal static class CodeSignRegistry
    {
        internal static void RegisterAssemblies(Assembly expected, Assembly actual) => 낒.AssemblyVerifier.Verify(expected, actual);
    }
}
