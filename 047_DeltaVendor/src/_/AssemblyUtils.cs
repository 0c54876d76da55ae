/*
 * Reads product name and version from an assembly's attributes for the assembly checks; each
 * helper returns null when the attribute is absent.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;

// ReSharper disable once CheckNamespace, IdentifierTypo, InconsistentNaming
namespace 냶
{
    internal static class AssemblyUtils
    {
        public static string GetProduct(this System.Reflection.Assembly assembly)
        {
            return assembly.GetAttribute<System.Reflection.AssemblyProductAttribute>()?.Product;
        }

        public static string GetVersion(this System.Reflection.Assembly assembly)
        {
            // Falls back to the file-version attribute when the first lookup finds nothing; null
            // if neither is found.
            return assembly.GetAttribute<System.Reflection.AssemblyVersionAttribute>()?.Version ??
                assembly.GetAttribute<System.Reflection.AssemblyFileVersionAttribute>()?.Version;
        }

        /// <summary>
        /// Takes the first attribute of that type declared on the assembly itself.
        /// </summary>
        public static TAttribute GetAttribute<TAttribute>(
                this System.Reflection.Assembly assembly)
            where TAttribute : Attribute =>
            assembly.GetCustomAttributes(
                typeof(TAttribute), false).FirstOrDefault() as TAttribute;
    }
}
