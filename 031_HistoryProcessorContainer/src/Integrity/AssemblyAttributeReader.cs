/*
 * Reads product and version attributes from assemblies, and AssemblyVersionCheck ends the process
 * when the second assembly's product or version differs from the platform assembly's.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;

// ReSharper disable once CheckNamespace

namespace Integrity;

internal static class AssemblyAttributeReader
{
	public static string GetProduct(this Assembly assembly)
	{
		return GetAttribute<AssemblyProductAttribute>(assembly)?.Product;
	}

	public static string GetVersion(this Assembly assembly)
	{
		// Falls back to the file version attribute when no assembly version attribute is found;
		// null if neither is present.
		return GetAttribute<AssemblyVersionAttribute>(assembly)?.Version ?? GetAttribute<AssemblyFileVersionAttribute>(assembly)?.Version;
	}

	public static TAttribute GetAttribute<TAttribute>(this Assembly assembly) where TAttribute : Attribute
	{
		// Returns the first matching attribute declared on the assembly, or null when there is
		// none.
		return assembly.GetCustomAttributes(typeof(TAttribute), false).FirstOrDefault() as TAttribute;
	}
}

internal static class AssemblyVersionCheck
{
	[MethodImpl(MethodImplOptions.AggressiveInlining)]
	internal static void Verify(Assembly platformAssembly, Assembly ownAssembly)
	{
		// Environment.Exit(0) ends the whole process with exit code 0 rather than throwing; two
		// null products compare equal and pass.
		if (AssemblyAttributeReader.GetProduct(platformAssembly) != AssemblyAttributeReader.GetProduct(ownAssembly))
		{
			Environment.Exit(0);
		}

		if (AssemblyAttributeReader.GetVersion(platformAssembly) != AssemblyAttributeReader.GetVersion(ownAssembly))
		{
			Environment.Exit(0);
		}
	}
}
