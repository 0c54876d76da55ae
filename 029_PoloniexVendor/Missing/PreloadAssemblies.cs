using System.Reflection;

namespace PoloniexVendor
{
    /// <summary>
    /// The static constructor's identity check: the same-build guard of 049_AppIntegrity (product
    /// and version of the core and of this part must agree, or the program ends).
    /// </summary>
    internal static class PreloadAssemblies
    {
        internal static void SampleMethod(Assembly core, Assembly vendor) => App.Integrity.AssemblyGuard.EnsureSameIdentity(core, vendor);
    }
}
