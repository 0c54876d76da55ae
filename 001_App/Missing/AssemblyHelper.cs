using System.Reflection;

namespace MilaTro
{
    /// <summary>
    /// The static constructor's checks under the names MilaTro calls them by, joined to 049_AppIntegrity's guards: the
    /// core's and this part's files must carry the Authenticode signature, and both assemblies must be of one product
    /// and version; otherwise the program ends.
    /// </summary>
    internal static class AssemblyHelper
    {
        internal static void LoadAssemblyFile(string assemblyPath) => App.Integrity.SignatureGuard.EnsureSigned(assemblyPath);

        internal static void LoadAssembly(Assembly core, Assembly vendor) => App.Integrity.AssemblyGuard.EnsureSameIdentity(core, vendor);
    }
}
