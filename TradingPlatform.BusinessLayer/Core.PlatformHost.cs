using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Settings.OTP;

namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>Opens the platform's browser windows (set by the host at start).</summary>
    public IBrowserFactory BrowserFactory { get; set; }

    /// <summary>Creates the sign-in browser of OAuth connections (set by the host at start).</summary>
    public IOAuthBrowserCreator OAuthBrowserCreator { get; set; }

    /// <summary>A connection asks the user for a one-time password: the holder to fill, the login, the message.</summary>
    public event Action<OTPHolder, string, string> OnRequestOTP;

    /// <summary>A connection to a real account starts while a simulator runs: the host asks the user (old, new connection name) whether to go on.</summary>
    public event Func<string, string, bool> OnAskUserConfirmationForTradingWithRunningEmulator;

    /// <summary>Shows the user a prepared notice (kept in the application's log as the other notices are).</summary>
    public void PushDealTicket(DealTicket dealTicket)
    {
        if (dealTicket != null)
            this.PushDealTicket(dealTicket.Header, dealTicket.Description, dealTicket.Type);
    }
}
