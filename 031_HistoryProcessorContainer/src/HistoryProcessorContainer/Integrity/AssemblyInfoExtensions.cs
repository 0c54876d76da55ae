/*
 * Reads an assembly's product name and version from its custom attributes, giving null when the
 * attribute is absent.
 */
#nullable enable
using System;
using System.Linq;
using System.Reflection;

namespace HistoryProcessorContainer.Integrity;

internal static class AssemblyInfoExtensions
{
    public static string? GetProduct(this Assembly assembly)
    {
        AssemblyProductAttribute? customAttribute = assembly.GetAttribute<AssemblyProductAttribute>();
        return customAttribute?.Product;
    }

    public static string? GetVersion(this Assembly assembly)
    {
        // AssemblyVersionAttribute wins; AssemblyFileVersionAttribute is read only when the first
        // is missing, and null results when neither exists.
        return assembly.GetAttribute<AssemblyVersionAttribute>()?.Version ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
    }

    public static T? GetAttribute<T>(this Assembly assembly) where T : Attribute
    {
        // Takes the first attribute of type T, or null when the assembly carries none.
        return assembly.GetCustomAttributes(typeof(T), inherit: false).FirstOrDefault() as T;
    }
}
