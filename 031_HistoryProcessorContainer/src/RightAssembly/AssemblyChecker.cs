/*
 * Ends the process with exit code 0 unless both assemblies report the same product string and the
 * same version string.
 */
using System;
using System.Runtime.CompilerServices;
using System.Reflection;
using AuthenticodeExaminer;

namespace RightAssembly
{
    internal static class AssemblyChecker
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void CheckAssemblies(Assembly ap, Assembly aq)
        {
            if (ap.GetProduct() != aq.GetProduct()) Environment.Exit(0);
            if (ap.GetVersion() != aq.GetVersion()) Environment.Exit(0);
        }
    }
}
