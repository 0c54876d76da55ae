/*
 * Reflection helpers that read the product and version attributes of an assembly.
 */
using System;
using System.Linq;
using System.Reflection;

namespace 냭
{
    internal static class AssemblyInfoExtensions
    {
        /// <summary>
        /// Get Product name from AssemblyProductAttribute
        /// </summary>
        internal static string GetProductName(this Assembly assembly)
        {
            // Returns null when the assembly has no product attribute.
            return assembly.GetAttribute<AssemblyProductAttribute>()?.Product;
        }

        /// <summary>
        /// Get Version from AssemblyVersionAttribute or AssemblyFileVersionAttribute
        /// </summary>
        internal static string GetVersion(this Assembly assembly)
        {
            // Falls back to the file version when the version attribute is missing or its value is
            // null.
            return assembly.GetAttribute<AssemblyVersionAttribute>()?.Version ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
        }

        /// <summary>
        /// Get Attribute
        /// </summary>
        internal static TAttribute GetAttribute<TAttribute>(this Assembly assembly)
            where TAttribute : Attribute
        {
            // Takes the first attribute of that type, without inherited ones, and returns null
            // when there is none.
            return (assembly.GetCustomAttributes(typeof(TAttribute), false)).FirstOrDefault() as TAttribute;
        }
    }
}
