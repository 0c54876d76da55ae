using TradingPlatform.BusinessLayer.Integration;

namespace OAuthConnector
{
    /// <summary>
    /// A step of <see cref="OAuthClient"/>'s sign-in: called with the sign-in's result for each page the browser
    /// window navigates to; it sets a token or an error on the result when the page carries one.
    /// </summary>
    public delegate void OAuthHandler(OAuthResult result, BrowserEventArgs e);
}
