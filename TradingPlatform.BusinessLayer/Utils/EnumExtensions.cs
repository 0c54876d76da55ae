using System.ComponentModel;
using System.Reflection;

namespace TradingPlatform.BusinessLayer.Utils;

public static class EnumExtensions
{
    /// <summary>The text of the value's [Description], or its name where it has none.</summary>
    public static string GetDescription(this Enum value)
        => value.GetType().GetField(value.ToString())?.GetCustomAttribute<DescriptionAttribute>()?.Description ?? value.ToString();

    /// <summary>The text of the value's [EnumMember] (its name in an API), or its name where it has none.</summary>
    public static string GetEnumMember(this Enum value)
        => value.GetType().GetField(value.ToString())?.GetCustomAttribute<System.Runtime.Serialization.EnumMemberAttribute>()?.Value ?? value.ToString();
}
