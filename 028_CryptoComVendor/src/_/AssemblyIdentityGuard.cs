/*
 * Compares two assemblies by their product attribute and then by their version, and ends the
 * process with exit code 0 at the first mismatch. The extension helpers read the first matching
 * custom attribute without inheritance and give null when it is absent, so two assemblies that
 * both lack an attribute count as equal on it.
 */
using System.Reflection;
using System.Runtime.CompilerServices;

namespace 넌
{
    internal static class AssemblyInfoExtensions
    {
        public static string? GetProduct(this Assembly assembly) => assembly.GetAttribute<AssemblyProductAttribute>()?.Product;

        /// <summary>
        /// Falls back to the file version only when no version attribute is found on the assembly.
        /// </summary>
        public static string? GetVersion(this Assembly assembly) => assembly.GetAttribute<AssemblyVersionAttribute>()?.Version ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;

        public static TAttribute? GetAttribute<TAttribute>(this Assembly assembly) where TAttribute : Attribute => assembly.GetCustomAttributes(typeof(TAttribute), false).FirstOrDefault() as TAttribute;
    }

    internal static class AssemblyIdentityGuard
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSameIdentity(Assembly expected, Assembly actual)
        {
            if (AssemblyInfoExtensions.GetProduct(expected) != AssemblyInfoExtensions.GetProduct(actual))
            {
                Environment.Exit(0);
            }

            if (AssemblyInfoExtensions.GetVersion(expected) != AssemblyInfoExtensions.GetVersion(actual))
            {
                Environment.Exit(0);
            }
        }
    }
}
