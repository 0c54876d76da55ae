namespace TradingPlatform.BusinessLayer.Settings.OTP;

/// <summary>A connection setting holding the one-time password exchange of a sign-in; its value is an OTPHolder.</summary>
public class SettingItemOTP : SettingItem
{
    private OTPHolder value;

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = value as OTPHolder;
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemOTP()
    { }

    public SettingItemOTP(string name, OTPHolder value, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
    }
}
