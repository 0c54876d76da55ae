// The vendor names its class under an older name (SubscribeInfo) where the part holds it as Integrity.SymbolSubscription.
global using SubscribeInfo = Integrity.SymbolSubscription;

using System.Reflection;

namespace JaldeNor
{
    /// <summary>
    /// The static constructor's guard calls, under the names it uses: Load checks the file's Authenticode signature
    /// (the part's Integrity.SignatureCheck), Register checks that both assemblies are of one build (the part's
    /// Integrity.AssemblyIdentityCheck). Either ends the program on failure.
    /// </summary>
    internal static class AssemblyLoader
    {
        internal static void Load(string path) => Integrity.SignatureCheck.EnsureSigned(path);
    }

    internal static class AssemblyResolver
    {
        internal static void Register(Assembly assembly, Assembly reference) => Integrity.AssemblyIdentityCheck.EnsureSameIdentity(assembly, reference);
    }
}
