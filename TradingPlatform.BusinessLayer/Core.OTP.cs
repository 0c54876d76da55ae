using TradingPlatform.BusinessLayer.Settings.OTP;

namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>Passes a connection's request for a one-time password to the host; with none listening the holder's
    /// callback runs at once (no password).</summary>
    public void RequestOTP(OTPHolder holder, string login, string message)
    {
        var handler = this.OnRequestOTP;
        if (handler != null)
            handler(holder, login, message);
        else
            holder.Callback?.Invoke();
    }
}
