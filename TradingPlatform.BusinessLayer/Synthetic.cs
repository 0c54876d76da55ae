namespace TradingPlatform.BusinessLayer;

/// <summary>A user-made symbol whose price is made from other symbols (its legs), kept with the host's settings.</summary>
public partial class Synthetic : Symbol
{
    private const string NameKey = "Name";
    private const string IdKey = "Id";
    private const string ModifierKey = "PriceModifierType";

    public SyntheticPriceModifierType PriceModifierType { get; set; }

    public Synthetic(string name, SyntheticPriceModifierType priceModifierType)
        : base(NewMessage(name), null)
    {
        this.Name = name;
        this.PriceModifierType = priceModifierType;
    }

    /// <summary>Its id, name, price modifier and legs; setting them back takes the values found by name.</summary>
    public List<SettingItem> Settings
    {
        get => new List<SettingItem>
        {
            new SettingItemString(IdKey, this.Id),
            new SettingItemString(NameKey, this.Name),
            new SettingItemInteger(ModifierKey, (int)this.PriceModifierType),
        }.Concat(this.LegsSettings).ToList();
        set
        {
            if (value == null)
                return;
            this.Id = value.GetValueOrDefault(this.Id, IdKey);
            this.Name = value.GetValueOrDefault(this.Name, NameKey);
            this.PriceModifierType = (SyntheticPriceModifierType)value.GetValueOrDefault((int)this.PriceModifierType, ModifierKey);
            this.Description = this.Name;
            this.LegsSettings = value;
        }
    }

    public override string ToString() => this.Name;
}
