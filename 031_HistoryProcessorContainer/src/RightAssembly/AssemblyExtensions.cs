/*
 * Reads product and version strings from an assembly's own custom attributes, giving null when an
 * attribute is absent; the version prefers AssemblyVersionAttribute and falls back to
 * AssemblyFileVersionAttribute.
 */
using System;
using System.Linq;
using System.Reflection;

namespace RightAssembly
{
    internal static class AssemblyExtensions
    {
        public static string GetProduct(this Assembly ap)
        {
            return GetAttribute<AssemblyProductAttribute>(ap)?.Product;
        }

        public static string GetVersion(this Assembly ap)
        {
            return GetAttribute<AssemblyVersionAttribute>(ap)?.Version ?? GetAttribute<AssemblyFileVersionAttribute>(ap)?.Version;
        }

        public static T GetAttribute<T>(this Assembly ap) where T : Attribute
        {
            return ap.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
        }
    }
}
