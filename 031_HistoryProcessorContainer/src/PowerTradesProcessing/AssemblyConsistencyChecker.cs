/*
 * Ends the process with exit code 0 when two assemblies differ in product name or version, as read
 * through AssemblyExtensions. The values are compared as strings, so two missing values count as
 * equal.
 */
namespace PowerTradesProcessing
{
    using System;
    using System.Reflection;
    using System.Runtime.CompilerServices;

    internal static class AssemblyConsistencyChecker
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
internal static void Verify(Assembly assembly, Assembly otherAssembly)
        {
            if (AssemblyExtensions.GetProduct(assembly) != AssemblyExtensions.GetProduct(otherAssembly))
            {
                Environment.Exit(0);
            }

            if (AssemblyExtensions.GetVersion(assembly) != AssemblyExtensions.GetVersion(otherAssembly))
            {
                Environment.Exit(0);
            }
        }
    }
}
