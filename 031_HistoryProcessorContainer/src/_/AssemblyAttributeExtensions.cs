// ReSharper disable once CheckNamespace
namespace 냭;

using System.Reflection;

static class AssemblyAttributeExtensions
{
	public static string GetProduct(this Assembly assembly)
	{
		return assembly.GetAttribute<AssemblyProductAttribute>()?.Product;
	}
	
	public static string GetVersion(this Assembly assembly)
	{
		// The assembly version is tried first, then the file version. The result is null when
		// neither attribute is present.
		return assembly.GetAttribute<AssemblyVersionAttribute>()?.Version
		       ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
	}

	public static TAttribute GetAttribute<TAttribute>(this Assembly assembly) where TAttribute : Attribute
	{
		// Returns the first attribute of the exact type, without inherited ones, or null when
		// there is none.
		return assembly.GetCustomAttributes(typeof(TAttribute), false)
			.FirstOrDefault() as TAttribute;
	}
}
