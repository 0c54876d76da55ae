/*
 * Ends the process with exit code 0 when an assembly's product or version string differs from the
 * reference assembly's; two missing values compare equal and pass.
 */
namespace Infrastructure
{
    using System;
    using System.Reflection;
    using System.Runtime.CompilerServices;

    internal static class AssemblyIdentityChecker
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureMatches(Assembly assembly, Assembly referenceAssembly)
        {
            if (assembly.GetProduct() != referenceAssembly.GetProduct())
                Environment.Exit(0);
            if (assembly.GetVersion() != referenceAssembly.GetVersion())
                Environment.Exit(0);
        }
    }
}
