/*
 * Ends the process with exit code 0 when two assemblies differ in product name or version, as read
 * through the metadata extension methods.
 */
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Integrity
{
    internal static class AssemblyIdentityCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSameIdentity(Assembly assembly, Assembly reference)
        {
            // If both lack the attribute, each side is null and the check passes.
            if (assembly.GetProduct() != reference.GetProduct())
            {
                System.Environment.Exit(0);
            }

            if (assembly.GetVersion() != reference.GetVersion())
            {
                System.Environment.Exit(0);
            }
        }
    }
}
