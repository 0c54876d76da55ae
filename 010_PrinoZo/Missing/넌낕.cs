using TradingPlatform.BusinessLayer.Utils;

namespace 넌;

/// <summary>
/// The facade's static start (the class is not in the repository): for the core's and the vendor's own file, the
/// assemblies they reference are loaded from their folders, as the other vendors' starts do before their checks.
/// </summary>
internal static class 넌낕
{
    internal static void 낿(string assemblyPath) => LoadAssembly.LoadReferencedAssembly(assemblyPath);
}
