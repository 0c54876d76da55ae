/*
 * Reads product and version strings from an assembly's own attributes. It takes the first match
 * and returns null when none is found; the version falls back to the file version attribute.
 */
using System.Reflection;

namespace Verification;

internal static class AssemblyInfoExtensions
{
    public static string? GetProduct(this Assembly ap) => GetAttribute<AssemblyProductAttribute>(ap)?.Product;
    public static string? GetVersion(this Assembly ap) => GetAttribute<AssemblyVersionAttribute>(ap)?.Version ?? GetAttribute<AssemblyFileVersionAttribute>(ap)?.Version;
    public static TAttribute? GetAttribute<TAttribute>(this Assembly ap) where TAttribute : Attribute => ap.GetCustomAttributes(typeof(TAttribute), false).FirstOrDefault() as TAttribute;
}
