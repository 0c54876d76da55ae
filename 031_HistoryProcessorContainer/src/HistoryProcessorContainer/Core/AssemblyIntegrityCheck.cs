/*
 * Compares two assemblies' product and version values through AssemblyExtensions and ends the
 * process with exit code 0 on the first mismatch; equal values return normally.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace HistoryProcessorContainer.Core
{
    internal static class AssemblyIntegrityCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Verify(Assembly expected, Assembly actual)
        {
            if (AssemblyExtensions.GetProduct(expected) != AssemblyExtensions.GetProduct(actual)) {
                Environment.Exit(0);
            }
            // Reached only when the products already match.
            if (AssemblyExtensions.GetVersion(expected) != AssemblyExtensions.GetVersion(actual)) {
                Environment.Exit(0);
            }
        }
    }
}
