namespace TradingPlatform.BusinessLayer;

/// <summary>A user-made symbol whose price is made from other symbols (its legs), kept with the host's settings.</summary>
public class Synthetic
{
    private const string NameKey = "Name";
    private const string IdKey = "Id";
    private const string ModifierKey = "PriceModifierType";

    public string Id { get; private set; } = Guid.NewGuid().ToString("N");
    public string Name { get; set; }
    public SyntheticPriceModifierType PriceModifierType { get; set; }

    public Synthetic(string name, SyntheticPriceModifierType priceModifierType)
    {
        this.Name = name;
        this.PriceModifierType = priceModifierType;
    }

    /// <summary>Its id, name and price modifier; setting them back takes the values found by name.</summary>
    public List<SettingItem> Settings
    {
        get => new()
        {
            new SettingItemString(IdKey, this.Id),
            new SettingItemString(NameKey, this.Name),
            new SettingItemInteger(ModifierKey, (int)this.PriceModifierType),
        };
        set
        {
            if (value == null)
                return;
            this.Id = value.GetValueOrDefault(this.Id, IdKey);
            this.Name = value.GetValueOrDefault(this.Name, NameKey);
            this.PriceModifierType = (SyntheticPriceModifierType)value.GetValueOrDefault((int)this.PriceModifierType, ModifierKey);
        }
    }

    public override string ToString() => this.Name;
}
