/*
 * Reads product and version strings from an assembly's custom attributes, returning null when an
 * attribute is absent.
 */
using System;
using System.Linq;
using System.Reflection;

namespace QuaroTro.Shared
{
    internal static class AssemblyExtensions
    {
        public static string GetProduct(this Assembly assembly) {
            return assembly.GetAttribute<AssemblyProductAttribute>()?.Product;
        }

        public static string GetVersion(this Assembly assembly) {
            // Prefers AssemblyVersionAttribute and falls back to AssemblyFileVersionAttribute, so
            // the result is null only when neither is present.
            return assembly.GetAttribute<AssemblyVersionAttribute>()?.Version
                   ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
        }

        public static TAttribute GetAttribute<TAttribute>(this Assembly assembly) where TAttribute : Attribute {
            // Inherited attributes are skipped, and when several match, the first one returned is
            // used.
            return assembly.GetCustomAttributes(typeof(TAttribute), false).FirstOrDefault() as TAttribute;
        }
    }
}
