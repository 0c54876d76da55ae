namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Provides data for events that are raised by a web browser control, containing information about the browser and
/// documents involved in the event.
/// </summary>
/// <remarks>Use NativeWebBrowserEventArgs to access details about events such as page navigation, loading, or
/// errors in a web browser implementation.</remarks>
public class NativeWebBrowserEventArgs
{
    string _url;

    /// <summary>
    /// Creates a new NativeWebBrowserEventArgs object using the specified URL.
    /// </summary>
    /// <param name="url">URL to use.</param>
    public NativeWebBrowserEventArgs(string url)
    {
        this.Url = url;
    }

    public string Url
    {
        get => _url;
        // The URL can be set only through the constructor.
        private set => _url = value;
    }
}
