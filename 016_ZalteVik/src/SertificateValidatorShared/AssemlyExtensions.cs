/*
 * Reflection helpers that read the product and version strings from an assembly's custom
 * attributes, returning null when the attribute is not present.
 */
using System;
using System.Linq;
using System.Reflection;

namespace SertificateValidatorShared;

#warning Внимание! Любое внесение изменений в этот код повлечет поломку Starter! Перед внесением любых изменений необходимо обратиться к разработчику Starter. Поломанный Starter будет отвечать за простой пользователей и ваш простой в том числе!
internal static class AssemlyExtensions
{
    public static string GetProduct(this Assembly assembly) => assembly.GetAttribute<AssemblyProductAttribute>()?.Product;

    /// <summary>
    /// Prefers AssemblyVersionAttribute and falls back to AssemblyFileVersionAttribute only when
    /// the first one is missing.
    /// </summary>
    public static string GetVersion(this Assembly assembly) => assembly.GetAttribute<AssemblyVersionAttribute>()?.Version ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;

    /// <summary>
    /// Returns the first attribute of type T, with inherit set to false, or null when there is
    /// none.
    /// </summary>
    public static T GetAttribute<T>(this Assembly assembly) where T : Attribute => assembly.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
}
