using System.Drawing;

namespace TradingPlatform.BusinessLayer;

/// <summary>A colour setting; it may carry a check box (WithCheckBox) whose state is Checked.</summary>
public partial class SettingItemColor : SettingItem
{
    private Color value;

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = value is Color color ? color : this.value;
            this.OnValueChanged(old, this.value);
        }
    }

    public bool WithCheckBox { get; set; }
    public bool Checked { get; set; }

    public SettingItemColor()
    { }

    public SettingItemColor(string name, Color value, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
    }
}
