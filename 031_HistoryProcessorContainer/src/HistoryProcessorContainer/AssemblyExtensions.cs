/*
 * Reads product and version metadata from an assembly's attributes. GetVersion prefers
 * AssemblyVersionAttribute and falls back to the file version.
 */
using System;
using System.Linq;
using System.Reflection;

namespace HistoryProcessorContainer
{
	internal static class AssemblyExtensions
	{
		public static string GetProduct(this Assembly assembly)
		{
			return GetAttribute<AssemblyProductAttribute>(assembly)?.Product;
		}

		public static string GetVersion(this Assembly assembly)
		{
			return GetAttribute<AssemblyVersionAttribute>(assembly)?.Version ?? GetAttribute<AssemblyFileVersionAttribute>(assembly)?.Version;
		}

		public static TAttribute GetAttribute<TAttribute>(this Assembly assembly) where TAttribute : Attribute
		{
			// Only attributes declared on the assembly itself count; with none, FirstOrDefault
			// gives null and the getters above return null.
			return assembly.GetCustomAttributes(typeof(TAttribute), inherit: false).FirstOrDefault() as TAttribute;
		}
	}
}
