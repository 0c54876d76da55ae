// ReSharper disable once CheckNamespace
namespace 냭;

using System.Runtime.CompilerServices;
using System.Reflection;

static class AssemblyIdentityValidator
{
	[MethodImpl(MethodImplOptions.AggressiveInlining)] 
	internal static void EnsureSameIdentity(Assembly first, Assembly second)
	{
		// Ends the process with exit code 0 when product names or versions differ. Two assemblies
		// that both lack an attribute compare equal, since null equals null.
		if (first.GetProduct() != second.GetProduct() || first.GetVersion() != second.GetVersion())
		{
			Environment.Exit(0);
		}
	}
}
