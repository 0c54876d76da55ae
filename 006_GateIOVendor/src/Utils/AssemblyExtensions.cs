/*
 * Reads assembly-level attributes for a product name and a version, giving null when the attribute
 * is absent.
 */
using System;
using System.Reflection;
using System.Linq;

namespace GateIOVendor.Utils;

internal static class AssemblyExtensions
{
    public static string GetProduct(this Assembly assembly) => assembly.GetAttribute<AssemblyProductAttribute>()?.Product;
    /// <summary>
    /// Prefers the assembly version attribute and falls back to the file version attribute only
    /// when the first is missing or its value is null.
    /// </summary>
    public static string GetVersion(this Assembly assembly) => assembly.GetAttribute<AssemblyVersionAttribute>()?.Version ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;

    /// <summary>
    /// Only attributes declared on the assembly itself are read; the first one returned is used,
    /// and none yields null.
    /// </summary>
    public static T GetAttribute<T>(this Assembly assembly) where T : Attribute => assembly.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
}
