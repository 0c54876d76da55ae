using System.Reflection;
using System.Runtime.CompilerServices;

namespace TDAmeritradeVendor;
/// <summary>
/// Helper class for assembly identity checks with Reflection code
/// </summary>
internal static class ChecksumHelper
{
    /// <summary>
    /// Exits the process when product name or version of the two assemblies differ
    /// </summary>
    /// <param name="iCurrentAssembly">Current assembly to compare with <paramref name="iCurrentInstanceAssembly"/></param>
    /// <param name="iCurrentInstanceAssembly">Current instance <see cref="Assembly"/></param>
    [MethodImpl(methodImplOptions: MethodImplOptions.AggressiveInlining)]
    internal static void CheckAssemblyCopyright(Assembly iCurrentAssembly, Assembly iCurrentInstanceAssembly)
    {
        // Two nulls compare equal, so assemblies that both lack a product name pass this check.
        if (iCurrentAssembly.ProductName() != iCurrentInstanceAssembly.ProductName())
        {
            // Exit code 0 makes this shutdown look like a normal exit to the caller.
            Environment.Exit(exitCode: 0);
        }

        // Compared as strings, so "1.0" and "1.0.0" count as different versions.
        if (iCurrentAssembly.AsmbVersion() != iCurrentInstanceAssembly.AsmbVersion())
        {
            Environment.Exit(exitCode: 0);
        }
    }
}
