/*
 * Reads assembly-level attributes by type to give the product name and a version string, which
 * prefers the assembly version attribute and falls back to the file version.
 */
using System.Reflection;

namespace TDAmeritradeVendor;

internal static class AssemblyExtensions
{
    public static string? ProductName(this Assembly assembly) => assembly.GetAttribute<AssemblyProductAttribute>()?.Product;

    public static string? AsmbVersion(this Assembly assembly)
    {
        // Null only when neither attribute is present.
        return assembly.GetAttribute<AssemblyVersionAttribute>()?.Version ??
               assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
    }

    public static TAttribute? GetAttribute<TAttribute>(this Assembly assembly) where TAttribute : Attribute
    {
        return assembly.GetCustomAttributes(typeof(TAttribute), false).FirstOrDefault() as TAttribute;
    }
}
