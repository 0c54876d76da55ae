using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>An account chosen as a setting. On the wire it travels as the account's id; the live account is looked up again.</summary>
[ProtoContract]
public partial class SettingItemAccount : SettingItem
{
    private Account value;

    [ProtoMember(1)]
    public string AccountId { get; set; }

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = value as Account;
            this.AccountId = this.value?.Id ?? value as string;
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemAccount()
    { }

    public SettingItemAccount(string name, Account value = null, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
        this.AccountId = value?.Id;
    }
}
