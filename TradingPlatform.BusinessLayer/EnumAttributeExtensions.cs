using System.Reflection;

namespace TradingPlatform.BusinessLayer;

public static class EnumAttributeExtensions
{
    /// <summary>The attribute of that kind set on an enum member, or null.</summary>
    public static T GetAttribute<T>(this Enum value) where T : Attribute =>
        value.GetType().GetField(value.ToString())?.GetCustomAttribute<T>(false);
}
