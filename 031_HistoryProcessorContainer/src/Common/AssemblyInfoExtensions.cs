/*
 * Reflection helpers that read the first matching assembly-level attribute and return null when it
 * is absent. GetVersion prefers AssemblyVersionAttribute and falls back to
 * AssemblyFileVersionAttribute.
 */
namespace Common
{
    #region Using Directives

    using System;
    using System.Reflection;
    using System.Linq;

    #endregion

    internal static class AssemblyInfoExtensions
    {
        public static string GetProduct(this Assembly assembly)
        {
            return assembly.GetAttribute<AssemblyProductAttribute>()?.Product;
        }

        public static string GetVersion(this Assembly assembly)
        {
            return assembly.GetAttribute<AssemblyVersionAttribute>()?.Version
                   ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
        }

        public static T GetAttribute<T>(this Assembly assembly) where T : Attribute
        {
            // Passing false skips inherited attributes, and the as-cast yields null when no
            // attribute is found.
            return assembly.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
        }
    }

}
