/*
 * Reads product and version strings from an assembly's own custom attributes, giving null when the
 * attribute is absent.
 */
namespace Infrastructure
{
    using System;
    using System.Linq;
    using System.Reflection;

    internal static class AssemblyExtensions
    {
        public static string GetProduct(this Assembly assembly) => assembly.GetAttribute<AssemblyProductAttribute>()?.Product;

        public static string GetVersion(this Assembly assembly)
        {
            var version = assembly.GetAttribute<AssemblyVersionAttribute>()?.Version;

            // The file version is used only when no AssemblyVersionAttribute value is found.
            return version ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
        }

        public static T GetAttribute<T>(this Assembly assembly) where T : Attribute => assembly.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
    }
}
