using System;
using System.Reflection;
using System.Runtime.CompilerServices;
namespace PolygonVendor.Helpers;

internal static class AssemblyIntegrityChecker
{
	/// <summary>
	/// Проверяет версию и название продукта / сборки.
	/// </summary>
	/// <param name="m">Текущая сборка.</param>
	/// <param name="n">Доверенная сборка.</param>
	[MethodImpl(MethodImplOptions.AggressiveInlining)]
	internal static void Verify(Assembly m, Assembly n)
	{
		// Null values compare equal here, so two assemblies without a product attribute pass this
		// check.
		if (AssemblyInfoExtensions.GetProduct(m) != AssemblyInfoExtensions.GetProduct(n))
		{
			Environment.Exit(0);
		}
		// Versions are compared as exact strings. This ends the process with exit code zero.
		if (AssemblyInfoExtensions.GetVersion(m) != AssemblyInfoExtensions.GetVersion(n))
		{
			Environment.Exit(0);
		}
	}
}
