/*
 * Reads product and version strings from an assembly's custom attributes, returning null when the
 * attribute is absent rather than throwing.
 */
namespace Integrity
{
    internal static class AssemblyMetadataExtensions
    {
        public static string GetProduct(this System.Reflection.Assembly assembly)
        {
            return assembly.GetAttribute<System.Reflection.AssemblyProductAttribute>()?.Product;
        }

        public static string GetVersion(this System.Reflection.Assembly assembly)
        {
            // Tries AssemblyVersionAttribute first and falls back to AssemblyFileVersionAttribute,
            // so the result is null only when neither is found.
            return assembly.GetAttribute<System.Reflection.AssemblyVersionAttribute>()?.Version ?? assembly.GetAttribute<System.Reflection.AssemblyFileVersionAttribute>()?.Version;
        }

        public static TAssemblyMeta GetAttribute<TAssemblyMeta>(this System.Reflection.Assembly assembly) where TAssemblyMeta : System.Attribute
        {
            // Looks only at attributes declared directly on the assembly and takes the first
            // match, or null for none.
            return System.Linq.Enumerable.FirstOrDefault(assembly.GetCustomAttributes(typeof(TAssemblyMeta), false)) as TAssemblyMeta;
        }
    }
}
