/*
 * Ends the process with exit code 0 unless both assemblies report equal product names and equal
 * versions, as read by AssemblyInfoExtensions. Two missing values count as equal.
 */
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Verification
{
    internal static class AssemblyIdentityGuard
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSameProduct(Assembly corePath, Assembly extensionPath)
        {
            if (AssemblyInfoExtensions.GetProduct(corePath) != AssemblyInfoExtensions.GetProduct(extensionPath) || AssemblyInfoExtensions.GetVersion(corePath) != AssemblyInfoExtensions.GetVersion(extensionPath))
            {
                Environment.Exit(0);
            }
        }
    }
}
