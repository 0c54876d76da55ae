namespace TradingPlatform.BusinessLayer.Settings.OTP;

/// <summary>Carries a one-time password between a connection that asks for it and the dialog that reads it.</summary>
public partial class OTPHolder
{
    /// <summary>The password the user typed.</summary>
    public string OTPValue { get; set; }

    /// <summary>Run by the dialog once the user confirmed (OTPValue set) or cancelled (OTPValue null).</summary>
    public Action Callback { get; set; }
}
