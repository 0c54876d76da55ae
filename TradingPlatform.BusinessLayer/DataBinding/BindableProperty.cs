using System.Collections.Concurrent;
using System.Reflection;

namespace TradingPlatform.BusinessLayer.DataBinding;

/// <summary>
/// Finds a bindable property of a type by its name: the [Bindable] name or the property's own name (either case).
/// </summary>
internal static class BindableProperty
{
    private static readonly ConcurrentDictionary<(Type, string), PropertyInfo> cache = new();

    public static PropertyInfo Find(Type type, string name)
    {
        if (type == null || string.IsNullOrEmpty(name))
            return null;

        return cache.GetOrAdd((type, name), key =>
        {
            var properties = AllProperties(key.Item1).ToArray();
            return properties.FirstOrDefault(p => p.GetCustomAttribute<BindableAttribute>()?.Name == key.Item2)
                ?? properties.FirstOrDefault(p => p.Name == key.Item2 && p.GetIndexParameters().Length == 0)
                ?? properties.FirstOrDefault(p => string.Equals(p.GetCustomAttribute<BindableAttribute>()?.Name, key.Item2, StringComparison.OrdinalIgnoreCase))
                ?? properties.FirstOrDefault(p => string.Equals(p.Name, key.Item2, StringComparison.OrdinalIgnoreCase) && p.GetIndexParameters().Length == 0);
        });
    }

    /// <summary>The type's properties and its base types' (their private ones too: a view model binds a base class's
    /// private [Bindable] property), the most derived first.</summary>
    private static IEnumerable<PropertyInfo> AllProperties(Type type)
    {
        for (var t = type; t != null; t = t.BaseType)
            foreach (var property in t.GetProperties(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                yield return property;
    }

    /// <summary>True when the changed name (a property name) stands for this property.</summary>
    public static bool Matches(PropertyInfo property, string changedName)
        => string.IsNullOrEmpty(changedName)
           || property.Name == changedName
           || property.GetCustomAttribute<BindableAttribute>()?.Name == changedName;
}
