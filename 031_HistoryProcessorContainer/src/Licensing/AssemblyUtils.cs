/*
 * Provides reflection extension methods that read an assembly's product and version strings; both
 * return null when the attribute is missing, and version falls back to the file version attribute.
 */
using System.Linq;
using System.Reflection;

namespace Licensing;

internal static class AssemblyUtils
{
    public static string GetProduct(this Assembly assembly)
    {
        return GetAttribute<AssemblyProductAttribute>(assembly)?.Product;
    }

    public static string GetVersion(this Assembly assembly)
    {
        return GetAttribute<AssemblyVersionAttribute>(assembly)?.Version
               ??
               GetAttribute<AssemblyFileVersionAttribute>(assembly)?.Version;
    }

    public static TAttribute GetAttribute<TAttribute>(this Assembly assembly) where 
    TAttribute : System.Attribute
    {
        // Searches attributes of exactly this type declared on the assembly and returns null if
        // none exist.
        return assembly.GetCustomAttributes(typeof(TAttribute), false).FirstOrDefault() as TAttribute;
    }
}
