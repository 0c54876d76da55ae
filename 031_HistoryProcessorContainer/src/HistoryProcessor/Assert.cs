/*
 * Compares the product name and version attributes of two assemblies and ends the process with
 * exit code 0 when either pair differs. VersionConsistency reads both values through the private
 * extension helpers below, so no exception reaches the caller when an attribute is missing.
 */
using System.Reflection;
using System.Runtime.CompilerServices;

#nullable enable

namespace HistoryProcessorChecks
{
    internal static class Assert
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void VersionConsistency(Assembly thisAssembly, Assembly uiAssembly)
        {
            var frameworkProduct = uiAssembly.GetAssemblyProductName();
            var thisProduct = thisAssembly.GetAssemblyProductName();

            // String != compares by value, and two null product names count as equal, so the check
            // passes when both assemblies lack the attribute.
            if (frameworkProduct != thisProduct)
                Environment.Exit(0);

            var frameworkProdVers = uiAssembly.GetAssemblyVersion();
            var thisProdVers = thisAssembly.GetAssemblyVersion();

            if (frameworkProdVers != thisProdVers)
                Environment.Exit(0);
        }

        private static string? GetAssemblyProductName(this Assembly assembly)
        {
            return assembly.GetCustomAttribute<AssemblyProductAttribute>()?.Product;
        }

        private static string? GetAssemblyVersion(this Assembly assembly)
        {
            // Uses the file version only when no AssemblyVersionAttribute is found on the
            // assembly.
            return assembly.GetCustomAttribute<AssemblyVersionAttribute>()?.Version
                   ?? assembly.GetCustomAttribute<AssemblyFileVersionAttribute>()?.Version;
        }

        private static TAttribute? GetCustomAttribute<TAttribute>(this Assembly assembly) where TAttribute : Attribute
        {
            // Reads only attributes declared on the assembly itself (inherit false) and takes the
            // first one, or null when there is none.
            return assembly.GetCustomAttributes(typeof(TAttribute), false).FirstOrDefault() as TAttribute;
        }
    }
}
