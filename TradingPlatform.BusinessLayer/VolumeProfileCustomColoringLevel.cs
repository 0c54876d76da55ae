using System.Drawing;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A custom colouring level of a cluster/volume profile: when checked, values from <see cref="Value"/> up take its
/// colours (left and right side, each with an optional label).
/// </summary>
public class VolumeProfileCustomColoringLevel
{
    public bool IsChecked { get; set; }
    public double Value { get; set; }
    public Color LeftColor { get; set; }
    public Color RightColor { get; set; }
    public string LeftColorLabel { get; set; }
    public string RightColorLabel { get; set; }

    /// <summary>Takes the other level's values (nothing where it is null).</summary>
    public void UpdateLevel(VolumeProfileCustomColoringLevel other)
    {
        if (other == null)
            return;
        this.IsChecked = other.IsChecked;
        this.Value = other.Value;
        this.LeftColor = other.LeftColor;
        this.RightColor = other.RightColor;
        this.LeftColorLabel = other.LeftColorLabel;
        this.RightColorLabel = other.RightColorLabel;
    }
}
