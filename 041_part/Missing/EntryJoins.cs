// The entry vendor's (HuobiGlobalVendor) small helpers that the part does not hold, written from their callers.
// The options it creates and fills are the part's HuobiVendorSettings.
global using ConnectionOptions = HuobiGlobalFullVendor.Settings.HuobiVendorSettings;
using System.Reflection;

namespace HuobiGlobalFullVendor
{
    /// <summary>The two values of the "Connection" radio: market data only, or trading with keys.</summary>
    internal static class UIElementOption
    {
        internal const string simple = "simple";
        internal const string advanced = "advanced";
    }

    /// <summary>
    /// The static constructor's file check, under the name it uses: the part's own Authenticode guard
    /// (HuobiGlobalVendor.SignatureIntegrity). An unsigned file ends the program.
    /// </summary>
    internal static class AssemblyHandler
    {
        internal static void LoadAssemblyByPath(string path) => global::HuobiGlobalVendor.SignatureIntegrity.EnsureSigned(path);
    }

    /// <summary>
    /// The static constructor's identity check, under the name it uses: the part's own same-build guard
    /// (HuobiGlobalVendor.AssemblyIntegrity). Another product or version ends the program.
    /// </summary>
    internal static class AssemblyResolver
    {
        internal static void Register(Assembly core, Assembly vendor) => global::HuobiGlobalVendor.AssemblyIntegrity.EnsureSameProductAndVersion(core, vendor);
    }
}
