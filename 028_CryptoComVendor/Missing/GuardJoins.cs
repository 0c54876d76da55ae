using System.Reflection;

namespace CryptoComVendor
{
    /// <summary>
    /// The static constructor's guard calls, under the names it uses: Register checks the file's Authenticode
    /// signature (the part's SignatureGuard), Initialize checks that both assemblies are of the same build (the
    /// part's AssemblyIdentityGuard). Either ends the program on failure.
    /// </summary>
    internal static class AssemblyLoader
    {
        internal static void Register(string path) => 넌.SignatureGuard.EnsureSigned(path);
    }

    internal static class TypeResolver
    {
        internal static void Initialize(Assembly expected, Assembly actual) => 넌.AssemblyIdentityGuard.EnsureSameIdentity(expected, actual);
    }
}
