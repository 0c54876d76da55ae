/*
 * Serves as a base for volume-profile coloring schemes, which pick colors per price level from a
 * key, price, volume and level index. Subclasses supply the available kinds, the coloring level
 * lookup and settings updates. The base holds shared configuration (relation, separator group,
 * precision and level type) and helpers that build levels, paint them and convert percent levels
 * to absolute values. Left and right colors default to Color.Empty, and settings default to an
 * empty list that ignores assignments.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Level1Bar;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace 냣
{
  internal abstract class VolumeProfileColoringBase : IThemeChanged, ICustomizable, IDisposable
  {
    protected const string LevelKey = "level";
    protected const string SessionKey = "session";
    protected const string AlertKey = "alert";
    private SettingItemRelation relation;
    private SettingItemSeparatorGroup separatorGroup;
    private int numericPrecision;
    private 난.LevelValueType levelType;

    public abstract void UpdateSettings(IList<SettingItem> settings, out bool needsRecalculation);

    internal abstract IEnumerable<난.ColoringLevelItemBase> GetAvailableKinds();

    /// <summary>
    /// Color.Empty is the default when a subclass gives no left color for the level.
    /// </summary>
    internal virtual Color GetLeftColor(
      long key,
      double price,
      double volume,
      int levelIndex)
    {
      return Color.Empty;
    }

    internal virtual Color GetRightColor(
      long key,
      double price,
      double volume,
      int levelIndex)
    {
      return Color.Empty;
    }

    internal abstract VolumeProfileCustomColoringLevel GetColoringLevel(
      long key,
      double price,
      double volume,
      int levelIndex);

    public SettingItemRelation Relation
    {
      get => relation;
      set => relation = value;
    }

    public SettingItemSeparatorGroup SeparatorGroup
    {
      get => separatorGroup;
      set => separatorGroup = value;
    }

    public int NumericPrecision
    {
      get => numericPrecision;
      set => numericPrecision = value;
    }

    public 난.LevelValueType LevelType
    {
      get => levelType;
      set => levelType = value;
    }

    /// <summary>
    /// The default exposes no settings and drops any assigned list; subclasses override both
    /// accessors.
    /// </summary>
    public virtual IList<SettingItem> Settings
    {
      get => new List<SettingItem>();
      set
      {
      }
    }

    /// <summary>
    /// Gives every non-null level the same left and right colors; null entries are skipped.
    /// </summary>
    protected void SetLevelColors(List<ColoringLevelItem> levels, Color leftColor, Color rightColor)
    {
      foreach (ColoringLevelItem obj in levels)
      {
        if (obj != null)
        {
          obj.Level.RightColor = rightColor;
          obj.Level.LeftColor = leftColor;
        }
      }
    }

    public virtual void Dispose()
    {
    }

    public virtual void OnThemeChanged()
    {
    }

    /// <summary>
    /// Creates an unchecked or checked level with the given value. A null or empty label falls back
    /// to the shared localized default label for its side.
    /// </summary>
    protected ColoringLevelItem CreateLevel(bool isChecked, double value, string leftColorLabel = null, string rightColorLabel = null)
    {
      return new ColoringLevelItem()
      {
        Level = new VolumeProfileCustomColoringLevel()
        {
          IsChecked = isChecked,
          Value = value,
          LeftColorLabel = string.IsNullOrEmpty(leftColorLabel) ? loc.key(g.qf.냔()) : leftColorLabel,
          RightColorLabel = string.IsNullOrEmpty(rightColorLabel) ? loc.key(g.qf.냦()) : rightColorLabel
        }
      };
    }

    /// <summary>
    /// For the Percent level type the stored value is a percentage of maxValue; a level of 25 with
    /// maxValue 800 gives 200. Any other type uses the value unchanged.
    /// </summary>
    protected double GetLevelValue(VolumeProfileCustomColoringLevel level, double maxValue)
    {
      return this.LevelType == 난.LevelValueType.Percent ? level.Value * maxValue / 100.0 : level.Value;
    }
  }
}
