using System.Drawing;

namespace TradingPlatform.BusinessLayer.Integration;

public partial interface IBrowser
{
    /// <summary>Raised on each page the browser loads, with its address.</summary>
    event BrowserEventHandler Navigated;

    /// <summary>Raised when the window closes.</summary>
    event BrowserEventHandler Closed;

    string BrowserTitle { get; set; }

    Size BrowerSize { get; set; }

    void Show();

    void Close();

    void Navigate(string address);
}
