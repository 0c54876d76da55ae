/*
 * Compares two assemblies by their product attribute and version string, and ends the process with
 * exit code 0 when either one differs. Two guard classes make the same comparison, one through
 * AssemblyInfoExtensions and one through AssemblyAttributeExtensions. Both helper classes read the
 * first matching custom attribute and return null when it is absent.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Extensions
{

    internal static class AssemblyIdentityGuard
    {
      [MethodImpl(MethodImplOptions.AggressiveInlining)]
      internal static void EnsureSameIdentity(Assembly assembly, Assembly expected)
      {
        // When both products are null they compare equal, so two assemblies that both lack the
        // attribute pass this step.
        if (AssemblyInfoExtensions.GetProduct(assembly) != AssemblyInfoExtensions.GetProduct(expected))
          Environment.Exit(0);
        if (AssemblyInfoExtensions.GetVersion(assembly) == AssemblyInfoExtensions.GetVersion(expected))
          return;
        Environment.Exit(0);
      }

    }


    internal static class AssemblyAttributeExtensions
    {
        public static string GetProduct(this Assembly assembly)
        {
            return GetAttribute<AssemblyProductAttribute>(assembly)?.Product;
        }

        public static string GetVersion(this Assembly assembly)
        {
            // The file version is read only when no AssemblyVersionAttribute instance is found,
            // and the result is null if both lookups fail.
            return GetAttribute<AssemblyVersionAttribute>(assembly)?.Version
                ?? GetAttribute<AssemblyFileVersionAttribute>(assembly)?.Version;
        }

        public static T GetAttribute<T>(this Assembly assembly) where T : Attribute
        {
            // Only the first matching attribute is returned, and an assembly without one yields
            // null.
            return assembly.GetCustomAttributes(typeof(T), inherit: false)
                .FirstOrDefault() as T;
        }

        
    }

    internal static class AssemblyIdentityCheck
    {
      [MethodImpl(MethodImplOptions.AggressiveInlining)]
      internal static void EnsureSameIdentity(Assembly assembly, Assembly expected)
      {
        if (AssemblyAttributeExtensions.GetProduct(assembly) != AssemblyAttributeExtensions.GetProduct(expected))
          Environment.Exit(0);
        if (AssemblyAttributeExtensions.GetVersion(assembly) == AssemblyAttributeExtensions.GetVersion(expected))
          return;
        Environment.Exit(0);
      }
    }
}
