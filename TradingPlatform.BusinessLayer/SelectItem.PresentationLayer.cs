namespace TradingPlatform.BusinessLayer;

public partial class SelectItem
{
    /// <summary>The block of a drop-down list the item is shown in.</summary>
    public SettingItemSeparatorGroup SeparatorGroup { get; set; }

    /// <summary>A question the user confirms before the item is chosen (none where null).</summary>
    public object SelectConfirmation { get; set; }

    /// <summary>What choosing the item runs, besides choosing it.</summary>
    public Action Action { get; set; }
}
