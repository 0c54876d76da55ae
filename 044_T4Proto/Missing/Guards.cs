using System.Reflection;

namespace LorneRix;

/// <summary>
/// The static constructor's file check, joined to 049_AppIntegrity's Authenticode signature guard: an unsigned file
/// ends the program.
/// </summary>
internal static class AssemblyHelper
{
    internal static void LoadAssembly(string assemblyPath) => App.Integrity.SignatureGuard.EnsureSigned(assemblyPath);
}

/// <summary>
/// The static constructor's identity check, joined to 049_AppIntegrity's same-build guard (product and version of the
/// core and of this part must agree, or the program ends).
/// </summary>
internal static class AssemblyCompatibilityChecker
{
    internal static void AreAssembliesCompatible(Assembly core, Assembly vendor) => App.Integrity.AssemblyGuard.EnsureSameIdentity(core, vendor);
}
