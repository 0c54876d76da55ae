using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Provides extension methods for working with <see cref="PluginParameters"/> and <see cref="Plugin"/> instances.
/// </summary>
public static class PluginParametersExtensions
{
    /// <summary>
    /// Gets the value from parameters by the specified key.
    /// </summary>
    /// <typeparam name="TValue">Type of value to return.</typeparam>
    /// <param name="parameters">The parameters to search in.</param>
    /// <param name="name">The name of value to search the type <see cref="TValue"/>.</param>
    /// <param name="defaultValue">The value to return when the specified key in not found in parameters or has type other than <see cref="TValue"/>.</param>
    /// <returns>A value from the parameters.</returns>
    public static TValue GetValue<TValue>(this PluginParameters parameters, string name, TValue defaultValue = default) => parameters != null && parameters.TryGetValue(name, out TValue value) ? value : defaultValue;
}
