/*
 * Ends the process with exit code 0 when two assemblies differ in product name or in version
 * string, both read through AssemblyInfoExtensions.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace 낣
{
	internal static class AssemblyIdentityCheck
	{
		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal static void EnsureSameProductAndVersion(Assembly first, Assembly second)
		{
			if (AssemblyInfoExtensions.GetProduct(first) != AssemblyInfoExtensions.GetProduct(second))
			{
				Environment.Exit(0);
			}
			// Plain string comparison, so two null versions count as equal and pass.
			if (AssemblyInfoExtensions.GetVersion(first) != AssemblyInfoExtensions.GetVersion(second))
			{
				Environment.Exit(0);
			}
		}
	}
}
