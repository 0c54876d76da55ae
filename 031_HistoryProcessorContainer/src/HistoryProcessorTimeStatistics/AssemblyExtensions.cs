using System;
using System.Linq;
using System.Reflection;

namespace HistoryProcessorTimeStatistics;

/// <summary>
/// Reads product and version information from assembly attributes
/// </summary>
internal static class AssemblyExtensions
{
    /// <summary>
    /// Returns the product name of the assembly or null
    /// </summary>
    public static string Product(this Assembly assembly)
    {
        // This is null when the attribute is missing. Two assemblies that both lack it compare as
        // equal in Checker.
        return assembly.GetAttribute<AssemblyProductAttribute>()?.Product;
    }

    /// <summary>
    /// Returns the assembly version, falling back to the file version, or null
    /// </summary>
    public static string Version(this Assembly assembly)
    {
        // The file version is used only when no assembly version attribute is present. Null comes
        // back only when both are missing.
        var version = assembly.GetAttribute<AssemblyVersionAttribute>()?.Version;
        if (version == null)
        {
            var fileVersion = assembly.GetAttribute<AssemblyFileVersionAttribute>();
            if (fileVersion == null)
            {
                return null;
            }

            version = fileVersion.Version;
        }

        return version;
    }

    /// <summary>
    /// Returns the first attribute of the given type declared on the assembly or null
    /// </summary>
    public static T GetAttribute<T>(this Assembly assembly) where T : Attribute
    {
        // The lookup does not inherit attributes, and the first match wins if more than one is
        // declared. The cast returns null when no attribute is found.
        return assembly.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
    }
}
