namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>Checks of the plugin code that end in an exception.</summary>
internal static class Assert
{
    /// <summary>Throws: the named thing is not supported here.</summary>
    public static void ThrowNotSupported(string name) => throw new NotSupportedException(name);
}
