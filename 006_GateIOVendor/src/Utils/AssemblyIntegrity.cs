/*
 * Ends the process quietly when two assemblies differ in product name or version, as read through
 * the attribute helpers; two null values count as equal.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace GateIOVendor.Utils;

internal static class AssemblyIntegrity
{
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void EnsureSameAssembly(Assembly assembly, Assembly reference)
    {
        if (assembly.GetProduct() != reference.GetProduct()) Environment.Exit(0);
        if (assembly.GetVersion() != reference.GetVersion()) Environment.Exit(0);
    }
}
