namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A page address of a platform browser window (null when the window closes).</summary>
public class BrowserEventArgs : EventArgs
{
    public BrowserEventArgs(string url) => this.Url = url;

    public string Url { get; }
}
