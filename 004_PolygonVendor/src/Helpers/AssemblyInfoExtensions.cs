using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
namespace PolygonVendor.Helpers;
/// <summary>
/// Методы для чтения сведений о продукте и версии из атрибутов сборки.
/// </summary>
internal static class AssemblyInfoExtensions
{
	/// <summary>
	///  Возвращает значение "Product" для сборки.
	/// </summary>
	/// <param name="m">Сборка для которой метод должен вернуть значение "Product".</param>
	/// <returns>Значение "Product" для конкретной сборки.</returns>
	public static string GetProduct(this Assembly m)
	{
		// Returns null when the assembly carries no AssemblyProductAttribute.
		string result = m.GetAttribute<AssemblyProductAttribute>()?.Product;
		return result;
	}

	/// <summary>
	///  Возвращает значение версии "Version" для сборки.
	/// </summary>
	/// <param name="m">Сборка для которой метод должен вернуть значение несущее сведения о версии.</param>
	/// <returns>Значение версии сборки.</returns>
	public static string GetVersion(this Assembly m)
	{
		// AssemblyVersionAttribute takes precedence, and AssemblyFileVersionAttribute is used only
		// when the first is absent. The result is null when neither attribute is present.
		string result = m.GetAttribute<AssemblyVersionAttribute>()?.Version ?? m.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
		return result;
	}

	/// <summary>
	/// Возвращает значение атрибута для сборки.
	/// </summary>
	/// <typeparam name="TAttribute">Тип атрибута.</typeparam>
	/// <param name="m">Конкретная сборка.</param>
	/// <returns>Значение атрибута для конкретной сборки.</returns>
	public static TAttribute GetAttribute<TAttribute>(this Assembly m) where TAttribute : Attribute => 
		((IEnumerable<object>)m.GetCustomAttributes(typeof(TAttribute), inherit: false)).FirstOrDefault() as TAttribute;
}
