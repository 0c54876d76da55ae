namespace TradingPlatform.BusinessLayer;

/// <summary>A secret setting (password, token, API secret); its value is a PasswordHolder.</summary>
public partial class SettingItemPassword : SettingItem
{
    private PasswordHolder value;

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = value switch
            {
                PasswordHolder holder => holder,
                string text => new PasswordHolder(text),
                _ => null
            };
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemPassword()
    { }

    public SettingItemPassword(string name, PasswordHolder value, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
    }
}
