/*
 * Reads product and version strings from an assembly's attributes for AssemblyIdentityCheck; the
 * version comes from the assembly version attribute, else the file version attribute, and any
 * missing value is null.
 */
using System;
using System.Linq;

// ReSharper disable once CheckNamespace
namespace Integrity
{
	internal static class AssemblyAttributes
	{
		public static string GetProduct(this System.Reflection.Assembly assembly)
		{
			return GetAttribute<System.Reflection.AssemblyProductAttribute>(assembly)?.Product;
		}

		public static string GetVersion(this System.Reflection.Assembly assembly)
		{
			return GetAttribute<System.Reflection.AssemblyVersionAttribute>(assembly)?.Version ?? GetAttribute<System.Reflection.AssemblyFileVersionAttribute>(assembly)?.Version;
		}

		public static TAttribute GetAttribute<TAttribute>(this System.Reflection.Assembly assembly) where TAttribute : Attribute
		{
			return assembly.GetCustomAttributes(typeof(TAttribute), false).FirstOrDefault() as TAttribute;
		}
	}
}
