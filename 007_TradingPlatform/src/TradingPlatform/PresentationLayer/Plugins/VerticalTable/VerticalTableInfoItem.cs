/*
 * Describes one row of a vertical info table: its key, display and group names, tooltip, sort
 * position, visibility flags, editing info and formatting type. UpdateBy fills every field from an
 * AdditionalInfoItem. Copy produces a duplicate whose EditingInfo is a separate instance, so
 * editing the copy's EditingInfo does not change the original's.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.VerticalTable;

public class VerticalTableInfoItem
{
    private string key;
    private int sortIndex;
    private bool visible;
    private string groupName;
    private bool hidden;
    private string toolTip;
    private string itemName;
    private EditingInfo editingInfo;
    private AdditionalInfoItemFormatingType formatingType;
    private bool isLink;

    public string Key
    {
        get => key;
        set => key = value;
    }

    public int SortIndex
    {
        get => sortIndex;
        set => sortIndex = value;
    }

    public bool Visible
    {
        get => visible;
        set => visible = value;
    }
    public string GroupName
    {
        get => groupName;
        set => groupName = value;
    }

    public bool Hidden
    {
        get => hidden;
        set => hidden = value;
    }

    public string ToolTip
    {
        get => toolTip;
        set => toolTip = value;
    }

    public string ItemName
    {
        get => itemName;
        set => itemName = value;
    }

    public EditingInfo EditingInfo
    {
        get => editingInfo;
        set => editingInfo = value;
    }

    public AdditionalInfoItemFormatingType FormatingType
    {
        get => formatingType;
        set => formatingType = value;
    }

    public bool IsLink
    {
        get => isLink;
        set => isLink = value;
    }
    /// <summary>
    /// These defaults hold only until UpdateBy runs or the properties are set: SortIndex 1000 and
    /// the group name "Default".
    /// </summary>
    public VerticalTableInfoItem()
    {
        SortIndex = 1000;
        GroupName = "Default";
    }

    /// <summary>
    /// Overwrites every field, including the constructor defaults. ItemName and GroupName receive
    /// keys rather than display text, and VerticalTableItem passes both through loc._ before
    /// showing them.
    /// </summary>
    public void UpdateBy(AdditionalInfoItem infoItem)
    {
        Key = infoItem.Id;
        SortIndex = infoItem.SortIndex;
        GroupName = infoItem.GroupInfo;
        Hidden = infoItem.Hidden;
        Visible = infoItem.Visible;
        IsLink = infoItem.IsLink;
        ToolTip = infoItem.ToolTipKey;
        ItemName = infoItem.NameKey;
        EditingInfo = infoItem.EditingInfo;
        FormatingType = infoItem.FormatingType;
    }
    /// <summary>
    /// EditingInfo is rebuilt through its constructor so the copy holds its own instance, and a
    /// null stays null. All other fields are assigned directly.
    /// </summary>
    public VerticalTableInfoItem Copy()
    {
        var result = new VerticalTableInfoItem
        {
            Key = this.Key,
            ItemName = this.ItemName,
            SortIndex = this.SortIndex,
            Visible = this.Visible,
            IsLink = this.IsLink,
            GroupName = this.GroupName,
            Hidden = this.Hidden,
            ToolTip = this.ToolTip,
            FormatingType = this.FormatingType,
            EditingInfo = this.EditingInfo == null ? null : new EditingInfo(this.EditingInfo)
        };

        return result;
    }
}
