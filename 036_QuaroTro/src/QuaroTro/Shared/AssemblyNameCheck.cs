/*
 * Ends the process with exit code 0 unless both assemblies report equal product and version
 * attribute values.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace QuaroTro.Shared
{
    internal static class AssemblyNameCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Verify(Assembly platformAssembly, Assembly vendorAssembly) {
            // When both products are missing they compare equal (null == null), so the check
            // passes.
            if (platformAssembly.GetProduct() != vendorAssembly.GetProduct()) {
                Environment.Exit(0);
            }

            if (platformAssembly.GetVersion() != vendorAssembly.GetVersion()) {
                Environment.Exit(0);
            }
        }
    }
}
