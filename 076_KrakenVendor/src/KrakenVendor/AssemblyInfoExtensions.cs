#pragma warning disable CS1591, CS0612

namespace KrakenVendor
{
    using System;
    using System.Linq;
    using System.Reflection;
    internal static class AssemblyInfoExtensions
    {
    	public static string GetProduct(this Assembly assembly)
    	{
    		return assembly.GetAttribute<AssemblyProductAttribute>()?.Product;
    	}
    	public static string GetVersion(this Assembly assembly)
    	{
    		// Uses the file version only when no AssemblyVersionAttribute is returned.
    		return (assembly.GetAttribute<AssemblyVersionAttribute>()?.Version) ?? (assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version);
    	}
    	public static TAttribute GetAttribute<TAttribute>(this Assembly assembly) where TAttribute: Attribute
    	{
    		// Inherited attributes are not searched, and with several matches the first is taken.
    		return assembly.GetCustomAttributes(typeof(TAttribute), false).FirstOrDefault() as TAttribute;
    	}
    }
}
#pragma warning restore CS1591, CS0612
