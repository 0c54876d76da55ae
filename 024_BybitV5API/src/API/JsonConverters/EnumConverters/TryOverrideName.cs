using System;

namespace BybitV5API.API.JsonConverters.EnumConverters
{
    /// <summary>
    /// Callback that may override the name used for an enum value
    /// </summary>
    /// <param name="enumType">Enum type</param>
    /// <param name="name">Original name</param>
    /// <param name="overrideName">Name to use instead</param>
    /// <returns>True, if the name was overridden</returns>
    public delegate bool TryOverrideName(Type enumType, string name, out ReadOnlyMemory<char> overrideName);
}
