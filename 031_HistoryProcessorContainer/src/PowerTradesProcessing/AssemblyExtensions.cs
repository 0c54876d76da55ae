/*
 * Reads product and version strings from an assembly's custom attributes and gives null when the
 * attribute is absent. GetVersion prefers AssemblyVersionAttribute and falls back to
 * AssemblyFileVersionAttribute. GetAttribute takes the first matching attribute.
 */
namespace PowerTradesProcessing
{
    using System;
    using System.Linq;
    using System.Reflection;

    internal static class AssemblyExtensions
    {
        public static string GetProduct(this Assembly assembly)
        {
            return assembly.GetAttribute<AssemblyProductAttribute>()?.Product;
        }

        public static string GetVersion(this Assembly assembly)
        {
            return assembly.GetAttribute<AssemblyVersionAttribute>()?.Version ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
        }

        public static T GetAttribute<T>(this Assembly assembly) where T : Attribute
        {
            return assembly.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
        }
    }
}
