/*
 * Compares the product names and versions read from two assemblies and ends the process with exit
 * code zero when either differs.
 */
#pragma warning disable CS1591, CS0612

namespace KrakenVendor
{
    using System;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    internal static class AssemblyIdentityGuard
    {
		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal static void EnsureSameIdentity(Assembly first, Assembly second)
		{
			// When both attributes are missing, both sides are null and count as equal.
			if (first.GetProduct() != second.GetProduct())
				Environment.Exit(0);
			if (first.GetVersion() != second.GetVersion())
				Environment.Exit(0);
		}
	}
}
#pragma warning restore CS1591, CS0612
