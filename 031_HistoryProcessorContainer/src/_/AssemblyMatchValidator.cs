/*
 * Compares two assemblies and ends the process with exit code 0 when their product or version
 * values differ.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace 냭
{
    internal static class AssemblyMatchValidator
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Validate(Assembly first, Assembly second)
        {
            // A mismatch ends the process at once, and no exception reaches the caller.
            if (first.GetProduct() != second.GetProduct()) Environment.Exit(0);
            if (first.GetVersion() != second.GetVersion()) Environment.Exit(0);
        }
    }
}
