namespace TradingPlatform.BusinessLayer.Settings.OTP;

public partial class OTPHolder
{
    /// <summary>
    /// Asks the user for the password through the host (Core.OnRequestOTP); the host fills OTPValue and runs Callback.
    /// Without a host that asks, Callback runs at once with no password.
    /// </summary>
    public void RequestOTP(string message, string login) => Core.Instance.RequestOTP(this, login, message);
}
