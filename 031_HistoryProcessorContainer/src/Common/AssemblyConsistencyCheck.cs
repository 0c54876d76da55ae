/*
 * Terminates the process with exit code 0 unless both assemblies report the same product name and
 * the same version string, as read through AssemblyInfoExtensions. The product is compared before
 * the version.
 */
namespace Common
{
    #region Using Directives

    using System;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using TradingPlatform.BusinessLayer.Utils;

    #endregion

    internal static class AssemblyConsistencyCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureMatching(Assembly first, Assembly second)
        {
            if (AssemblyInfoExtensions.GetProduct(first) != AssemblyInfoExtensions.GetProduct(second))
            {
                Environment.Exit(0);
            }

            if (AssemblyInfoExtensions.GetVersion(first) != AssemblyInfoExtensions.GetVersion(second))
            {
                Environment.Exit(0);
            }
        }
    }

}
