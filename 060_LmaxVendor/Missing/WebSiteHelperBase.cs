// The part names the browser accounts' pieces under other names in its files: the sign-in details (ConnectionParameters,
// the vendor's BrowserSignIn), a position read from the trading site (PositionRecord, WebPositionRecord), and, in AccountMessageGenerator, the
// trading site's helper (LmaxHelper: WebSiteHelper) and the account site (LmaxModule: LmaxFxAccount).
global using ConnectionParameters = 낗.BrowserSignIn;
global using PositionRecord = 낗.WebPositionRecord;
global using LmaxHelper = LmaxVendor.WebSiteHelper;
global using LmaxModule = LMAXVendor.LmaxFxAccount;
using LMAXVendor;
using TradingPlatform.PresentationLayer.Plugins;

namespace LmaxVendor
{
    /// <summary>
    /// The trading site's browser account under WebSiteHelper: LmaxAccount's hidden browser window, sign-in and cookie
    /// download, with the site's root address chosen by the helper (the demo address when the flag is set), the
    /// helper's own start once the sign-in page has loaded, and its signed-in state and verification error as the
    /// account's, so Connect waits for them.
    /// </summary>
    internal abstract class WebSiteHelperBase : LmaxAccount
    {
        protected bool _initialized { get => AuthCompleted; set => AuthCompleted = value; }

        protected string _verificationError { get => LastError; set => LastError = value; }

        protected abstract string GetRootUrl(bool fix);

        protected abstract void InitBrowser(NativeWebBrowserEventArgs arg);

        protected override string GetAddress(bool isDemo) => GetRootUrl(isDemo);

        protected override void OnLoginPageLoaded(NativeWebBrowserEventArgs e) => InitBrowser(e);

        /// <summary>A page of the site read with the browser's session cookies.</summary>
        protected string GetResponse(string address) => DownloadWithCookies(address);
    }
}
