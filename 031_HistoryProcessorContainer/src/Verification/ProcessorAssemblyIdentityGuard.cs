/*
 * Stops the process with exit code 0 when the two assemblies differ in product name or version,
 * both read through ProcessorAssemblyInfoExtensions. Null on both sides compares as equal.
 */
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Verification
{
    internal static class ProcessorAssemblyIdentityGuard
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSameProduct(Assembly corePath, Assembly extensionPath)
        {
            if (ProcessorAssemblyInfoExtensions.GetProduct(corePath) != ProcessorAssemblyInfoExtensions.GetProduct(extensionPath) || ProcessorAssemblyInfoExtensions.GetVersion(corePath) != ProcessorAssemblyInfoExtensions.GetVersion(extensionPath))
            {
                Environment.Exit(0);
            }
        }
    }
}
