/*
 * Reads product and version metadata from an assembly's custom attributes, returning null when an
 * attribute is absent.
 */
using System.Reflection;


// Implements some usable extensions.
namespace 낒
{
    /// <summary>
    /// Offers some usable extensions.
    /// </summary>
    internal static class AssemblyExtensions
    {
        public static string GetProduct(this Assembly assembly)
        {
            return assembly.GetAttribute<AssemblyProductAttribute>()?.Product;
        }

        public static string GetVersion(this Assembly assembly)
        {
            // Prefers AssemblyVersionAttribute and falls back to AssemblyFileVersionAttribute only
            // when the first is missing, so null comes back only if neither is present.
            return assembly.GetAttribute<AssemblyVersionAttribute>()?.Version ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
        }

        public static T GetAttribute<T>(this Assembly assembly) where T : Attribute {
            // Takes the first attribute of type T, ignoring inherited ones; returns null when
            // there is none.
            return assembly.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
        }
    }
}
