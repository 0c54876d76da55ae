/*
 * Ends the process with exit code 0 when the second assembly's product name or version string
 * differs from the platform assembly's; two missing values compare equal and pass.
 */
using System;
using System.Runtime.CompilerServices;

// ReSharper disable once CheckNamespace
namespace Integrity
{
	internal static partial class AssemblyIdentityCheck
	{
		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal static void Verify(System.Reflection.Assembly platformAssembly, System.Reflection.Assembly ownAssembly)
		{
			if (AssemblyAttributes.GetProduct(platformAssembly) != AssemblyAttributes.GetProduct(ownAssembly))
			{
				Environment.Exit(0);
			}

			if (AssemblyAttributes.GetVersion(platformAssembly) != AssemblyAttributes.GetVersion(ownAssembly))
			{
				Environment.Exit(0);
			}
		}
	}
}
