/*
 * Extension helpers read an assembly's product name and version from its assembly-level attributes
 * and return null when an attribute is absent.
 */
using System;
using System.Linq;
using System.Reflection;
using TradingPlatform.BusinessLayer;

namespace Custom.Utils
{
    internal static class Environments
    {
        public static string GetProductName(this Assembly assembly)
        {
            return assembly.GetCustomAttribute<AssemblyProductAttribute>()?.Product;
        }

        /// <summary>
        /// Tries AssemblyVersionAttribute first and falls back to the file version; returns null
        /// when neither is present.
        /// </summary>
        public static string GetProductVersion(this Assembly assembly)
        {
            return assembly.GetCustomAttribute<AssemblyVersionAttribute>()?.Version
                   ?? assembly.GetCustomAttribute<AssemblyFileVersionAttribute>()?.Version;
        }

        /// <summary>
        /// Takes the first attribute of type T declared on the assembly, or null when there is
        /// none.
        /// </summary>
        public static T GetCustomAttribute<T>(this Assembly assembly) where T : Attribute
        {
            return assembly.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
        }
    }
}
