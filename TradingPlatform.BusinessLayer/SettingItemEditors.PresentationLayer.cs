namespace TradingPlatform.BusinessLayer;

// What the settings screens read of these setting kinds beyond their values.

public partial class SettingItemSeparatorGroup : ISettingsGroup
{
    /// <summary>Whether the block is open (null: its default).</summary>
    public bool? ExpandedState { get; set; }
    public bool DefaultExpandedState { get; set; } = true;

    /// <summary>The setting (a check box) that switches every setting of the block on or off, where there is one.</summary>
    public string ItemsEnabilitySettingName { get; set; }
}

public partial class SettingItemGroup
{
    /// <summary>Whether the screen may add an empty group of this kind (the user adds the settings).</summary>
    public bool AllowCreateEmptyGroup { get; set; }
}

public partial class SettingItemTimeZone
{
    /// <summary>Whether the user keeps this zone among the favourites.</summary>
    public bool IsFavorite { get; set; }
}

public partial class SettingItemColor
{
    /// <summary>Whether the colour may be switched off (no colour).</summary>
    public bool AllowDisableColor { get; set; }

    /// <summary>The caption of the colour.</summary>
    public string ColorText { get; set; }
}

public partial class SettingItemPairColor
{
    public bool WithCheckBox { get; set; }
    public bool Checked { get; set; }
    public bool AllowDisableColor1 { get; set; }
    public bool AllowDisableColor2 { get; set; }
}

public partial class AdditionalInfoItem
{
    /// <summary>Whether the item is shown (hidden items are kept but not shown).</summary>
    public bool Visible { get; set; } = true;
}

public partial class PasswordHolder
{
    /// <summary>Whether the password is saved with the settings (the same as IsSavePassword).</summary>
    public bool SavePassword
    {
        get => this.IsSavePassword;
        set => this.IsSavePassword = value;
    }

    /// <summary>The address where the user recovers a forgotten password, where the vendor gives one.</summary>
    public string RecoverUrl { get; set; }
}

public partial class SlTpHolder
{
    private const string TYPE = "Type";
    private const string PRICE = "Price";
    private const string PRICE_MEASUREMENT = "PriceMeasurement";
    private const string IS_TRAILING = "IsTrailing";
    private const string QUANTITY = "Quantity";

    public SlTpHolder()
    { }

    /// <summary>A holder read from its settings (as Settings writes them).</summary>
    public SlTpHolder(IList<SettingItem> settings)
    {
        this.Settings = settings;
    }

    public IList<SettingItem> Settings
    {
        get => new List<SettingItem>
        {
            new SettingItemInteger(TYPE, (int)this.Type),
            new SettingItemDouble(PRICE, this.Price),
            new SettingItemInteger(PRICE_MEASUREMENT, (int)this.PriceMeasurement),
            new SettingItemBoolean(IS_TRAILING, this.IsTrailing),
            new SettingItemDouble(QUANTITY, this.Quantity),
        };
        set
        {
            if (value == null)
                return;
            if (value.TryGetValue(TYPE, out int type))
                this.Type = (CloseOrderType)type;
            if (value.TryGetValue(PRICE, out double price))
                this.Price = price;
            if (value.TryGetValue(PRICE_MEASUREMENT, out int measurement))
                this.PriceMeasurement = (PriceMeasurement)measurement;
            if (value.TryGetValue(IS_TRAILING, out bool trailing))
                this.IsTrailing = trailing;
            if (value.TryGetValue(QUANTITY, out double quantity))
                this.Quantity = quantity;
        }
    }
}

public partial class Position
{
    /// <summary>The position's id unique among all connections.</summary>
    public string UniqueId => $"{this.ConnectionId}|{this.Id}";

    /// <summary>Whether a break-even stop can be set: the position is open and its symbol has a price beyond the open price in its favour.</summary>
    public bool IsBreakevenPossible()
    {
        if (this.Symbol == null || this.Quantity == 0)
            return false;
        double price = this.Side == Side.Buy ? this.Symbol.Bid : this.Symbol.Ask;
        if (double.IsNaN(price))
            return false;
        return this.Side == Side.Buy ? price > this.OpenPrice : price < this.OpenPrice;
    }
}

public partial class ConnectionStateChangedEventArgs
{
    /// <summary>The state before the change (the same as OldState).</summary>
    public ConnectionState PreviousState => this.OldState;
}

public abstract partial class Strategy
{
    /// <summary>The name the user gave this strategy's instance (null: it goes by its strategy's name).</summary>
    public string InstanceName { get; set; }
}

public partial class BusinessObjects
{
    /// <summary>The order types the connection's vendor offers.</summary>
    public OrderType[] OrderTypes => this.connection?.OrderTypes ?? Array.Empty<OrderType>();
}
