/*
 * Ends the process with exit code 0 when two assemblies differ in product or version read through
 * AssemblyUtils; null on both sides counts as equal.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Licensing;

internal static class AssemblyChecker
{
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void Check(Assembly baseAssembly, Assembly userAssembly)
    {
        if (AssemblyUtils.GetProduct(baseAssembly) != AssemblyUtils.GetProduct(userAssembly))
        {
            Environment.Exit(0);
        }

        if (AssemblyUtils.GetVersion(baseAssembly) != AssemblyUtils.GetVersion(userAssembly))
        {
            Environment.Exit(0);
        }
    }
}
