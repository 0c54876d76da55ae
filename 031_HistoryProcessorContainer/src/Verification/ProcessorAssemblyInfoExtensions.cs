/*
 * Reads an assembly's product and version from its own attributes, taking the first match or null.
 * When no version attribute is found, it uses the file version.
 */
using System.Reflection;

namespace Verification;

internal static class ProcessorAssemblyInfoExtensions
{
    public static string? GetProduct(this Assembly ap) => GetAttribute<AssemblyProductAttribute>(ap)?.Product;
    public static string? GetVersion(this Assembly ap) => GetAttribute<AssemblyVersionAttribute>(ap)?.Version ?? GetAttribute<AssemblyFileVersionAttribute>(ap)?.Version;
    public static TAttribute? GetAttribute<TAttribute>(this Assembly ap) where TAttribute : Attribute => ap.GetCustomAttributes(typeof(TAttribute), false).FirstOrDefault() as TAttribute;
}
