/*
 * Reads the product and version strings from an assembly's own attributes, giving null when the
 * attribute is absent.
 */
using System;
using System.Linq;
using System.Reflection;

namespace 낣
{
	internal static class AssemblyInfoExtensions
	{
		public static string GetProduct(this Assembly assembly)
		{
			return assembly.GetAttribute<AssemblyProductAttribute>()?.Product;
		}

		public static string GetVersion(this Assembly assembly)
		{
			// The assembly version attribute is used first, and the file version only when the
			// first yields null.
			return assembly.GetAttribute<AssemblyVersionAttribute>()?.Version ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
		}

		public static TAttribute GetAttribute<TAttribute>(this Assembly assembly) where TAttribute : Attribute
		{
			// Only attributes declared directly on the assembly count, and the first match is
			// used.
			return assembly.GetCustomAttributes(typeof(TAttribute), inherit: false)?.FirstOrDefault() as TAttribute;
		}
	}
}
