/*
 * Terminates the process with exit code 0 on the first mismatch between two assemblies' product or
 * version strings from AssemblyAttributeUtils; versions are compared only after products agree.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Licensing;

internal static class AssemblyMatchChecker
{
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void Check(Assembly baseAssembly, Assembly userAssembly)
    {
        if (AssemblyAttributeUtils.GetProduct(baseAssembly) != AssemblyAttributeUtils.GetProduct(userAssembly))
        {
            Environment.Exit(0);
        }

        if (AssemblyAttributeUtils.GetVersion(baseAssembly) != AssemblyAttributeUtils.GetVersion(userAssembly))
        {
            Environment.Exit(0);
        }
    }
}
