namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// Helpers vendors import statically. Also runs an action on a value and hands the value on, so a created object can
/// be set up inside one expression.
/// </summary>
public static class EnumLocalizator
{
    public static T Also<T>(this T value, Action<T> action)
    {
        action?.Invoke(value);
        return value;
    }
}
