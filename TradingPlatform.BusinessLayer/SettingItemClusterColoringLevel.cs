namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A setting whose value is one colouring level of a cluster/volume profile (on/off, the threshold value, its left and
/// right colours); its editor steps the value by Increment with NumericPrecision decimals between Minimum and Maximum.
/// </summary>
public class SettingItemClusterColoringLevel : SettingItem
{
    public decimal Minimum { get; set; } = decimal.MinValue;
    public decimal Maximum { get; set; } = decimal.MaxValue;
    public decimal Increment { get; set; } = 1;
    public int NumericPrecision { get; set; }

    /// <summary>Whether the level has a right colour too (else only the left one is edited).</summary>
    public bool WithRightColor { get; set; } = true;

    public SettingItemClusterColoringLevel()
    { }

    public SettingItemClusterColoringLevel(string name, VolumeProfileCustomColoringLevel value, int sortIndex = 0, int groupId = 0)
        : base(name, value, sortIndex)
    {
        this.GroupId = groupId;
    }

    /// <summary>The editor group the level belongs to (levels of one scheme share it).</summary>
    public int GroupId { get; set; }

    public override SettingItemType Type => SettingItemType.ClusterColoringLevelsCollection;

    protected override bool IsValueTypeValid(object value) => value is null or VolumeProfileCustomColoringLevel;
}
