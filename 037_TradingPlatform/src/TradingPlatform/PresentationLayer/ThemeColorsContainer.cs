/*
 * Stores one color per described theme color and converts that map to and from name-keyed input,
 * settings items and palette text lines. The static constructor scans the ThemeColor enum once and
 * builds two shared lookups: attribute name to enum value, and enum value to its description
 * attribute. Instances keep their own enum-keyed color map. Name-keyed input goes through the name
 * lookup, while output walks the map and uses the description lookup for names and groups.
 * Equality and hashing compare the color maps entry by entry.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using App.Text;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer;

public class ThemeColorsContainer : 
  IThemeColorsContainer,
  ICustomizable,
  IEquatable<ThemeColorsContainer>
{
  private static readonly IDictionary<string, ThemeColor> colorsByName;
  private static readonly IDictionary<ThemeColor, ThemeColorDescriptionAttribute> descriptions;
  private readonly IDictionary<ThemeColor, Color> colors;

  static ThemeColorsContainer()
  {
    ThemeColorsContainer.colorsByName = (IDictionary<string, ThemeColor>) new Dictionary<string, ThemeColor>();
    ThemeColorsContainer.descriptions = (IDictionary<ThemeColor, ThemeColorDescriptionAttribute>) new Dictionary<ThemeColor, ThemeColorDescriptionAttribute>();
    // Enum values without a ThemeColorDescriptionAttribute are left out of both lookups, so they
    // have no name and are never listed. If two values share an attribute name, the later one
    // replaces the earlier one in the name lookup.
    foreach (ThemeColor themeColor in Enum.GetValues<ThemeColor>())
    {
      ThemeColorDescriptionAttribute attribute = themeColor.GetAttribute<ThemeColorDescriptionAttribute>();
      if (attribute != null)
      {
        ThemeColorsContainer.colorsByName[attribute.Name] = themeColor;
        ThemeColorsContainer.descriptions[themeColor] = attribute;
      }
    }
  }

  internal ThemeColorsContainer()
  {
    this.colors = (IDictionary<ThemeColor, Color>) new Dictionary<ThemeColor, Color>();
    // Seeds every described color with the default Color, so all described keys are present before
    // any LoadColors or Settings call.
    foreach (ThemeColor key in (IEnumerable<ThemeColor>) ThemeColorsContainer.descriptions.Keys)
      this.colors[key] = new Color();
  }

  internal ThemeColorsContainer(ThemeColorsContainer e)
  {
    // Color is a struct, so this copy shares no state with the source container.
    this.colors = (IDictionary<ThemeColor, Color>) e.colors.ToDictionary<KeyValuePair<ThemeColor, Color>, ThemeColor, Color>(pair => pair.Key, pair => pair.Value);
  }

  internal void LoadColors(IDictionary<string, Color> e)
  {
    foreach (KeyValuePair<string, Color> keyValuePair in (IEnumerable<KeyValuePair<string, Color>>) e)
    {
      ThemeColor key;
      // Unknown names are silently skipped; known names overwrite the existing entry.
      if (ThemeColorsContainer.colorsByName.TryGetValue(keyValuePair.Key, out key))
        this.colors[key] = keyValuePair.Value;
    }
  }

  internal IEnumerable<string> GetPaletteEntries()
  {
    string str1 = (string) null;
    foreach (KeyValuePair<ThemeColor, Color> keyValuePair in (IEnumerable<KeyValuePair<ThemeColor, Color>>) this.colors)
    {
      ThemeColor themeColor;
      Color color;
      keyValuePair.Deconstruct(out themeColor, out color);
      ThemeColor key = themeColor;
      Color value = color;
      ThemeColorDescriptionAttribute colorDescriptionAttribute;
      if (ThemeColorsContainer.descriptions.TryGetValue(key, out colorDescriptionAttribute))
      {
        string str2 = $"{StringResources.냎낦()}{colorDescriptionAttribute.Name}{StringResources.냡()}{ColorTranslator.ToHtml(value)}{StringResources.낭낿()}";
        // A separator is emitted only when the group changes between consecutive described
        // entries, never before the first. For groups A, A, B the output is entry, entry,
        // separator, entry.
        if (str1 != null && str1 != colorDescriptionAttribute.Group)
          yield return StringResources.낭냪();
        yield return str2;
        // The group is remembered only after an entry is emitted, so colors without a description
        // do not affect grouping.
        str1 = colorDescriptionAttribute.Group;
      }
    }
  }

  public IList<SettingItem> Settings
  {
    get
    {
      List<SettingItem> settings = new List<SettingItem>();
      int sortIndex = 0;
      SettingItemSeparatorGroup settingItemVisualGroup = (SettingItemSeparatorGroup) null;
      foreach (KeyValuePair<ThemeColor, Color> keyValuePair in (IEnumerable<KeyValuePair<ThemeColor, Color>>) this.colors)
      {
        ThemeColorDescriptionAttribute colorDescriptionAttribute;
        if (ThemeColorsContainer.descriptions.TryGetValue(keyValuePair.Key, out colorDescriptionAttribute))
        {
          // A new group item is created whenever the group differs from the previous item's group.
          // A group that reappears later in the enumeration therefore gets a second separator
          // group.
          if (settingItemVisualGroup == null || settingItemVisualGroup.Text != colorDescriptionAttribute.Group)
            settingItemVisualGroup = new SettingItemSeparatorGroup(colorDescriptionAttribute.Group, sortIndex++);
          List<SettingItem> settingItemList = settings;
          SettingItemColor settingItemColor = new SettingItemColor(colorDescriptionAttribute.Name, keyValuePair.Value);
          settingItemColor.Text = loc._(colorDescriptionAttribute.VisualName, (string) null, StringResources.넌냙());
          // Groups and colors share one counter. For groups A, A, B: group A gets 0, its colors
          // get 1 and 2, group B gets 3 and its color gets 4.
          settingItemColor.SortIndex = sortIndex++;
          settingItemColor.SeparatorGroup = settingItemVisualGroup;
          settingItemList.Add((SettingItem) settingItemColor);
        }
      }
      return (IList<SettingItem>) settings;
    }
    set
    {
      foreach (SettingItem settingItem in (IEnumerable<SettingItem>) value)
      {
        ThemeColor key;
        // Items whose name is not a known theme color name are ignored, as in LoadColors.
        if (ThemeColorsContainer.colorsByName.TryGetValue(settingItem.Name, out key))
          this.colors[key] = settingItem.GetValue<Color>();
      }
    }
  }

  public Color GetColor(ThemeColor themeColor)
  {
    Color color;
    // Colors missing from the map come back as the default Color instead of throwing.
    return this.colors.TryGetValue(themeColor, out color) ? color : new Color();
  }

  /// <summary>
  /// This can add enum values that have no description. Those entries are stored but skipped by
  /// Settings and GetPaletteEntries.
  /// </summary>
  public void SetColor(ThemeColor themeColor, Color color) => this.colors[themeColor] = color;

  public bool Equals(ThemeColorsContainer other)
  {
    if (other == null)
      return false;
    if (this == other)
      return true;
    if (this.colors != null && other.colors != null)
    {
      // With equal counts, finding every key of this map in the other map with the same color
      // means both maps hold the same pairs.
      if (this.colors.Count != other.colors.Count)
        return false;
      foreach (KeyValuePair<ThemeColor, Color> keyValuePair in (IEnumerable<KeyValuePair<ThemeColor, Color>>) this.colors)
      {
        ThemeColor themeColor;
        Color color1;
        keyValuePair.Deconstruct(out themeColor, out color1);
        ThemeColor key = themeColor;
        Color color2 = color1;
        Color color3;
        if (!other.colors.TryGetValue(key, out color3))
          return false;
        if (color2 != color3)
          return false;
      }
    }
    return true;
  }

  public override bool Equals(object obj)
  {
    if (obj == null)
      return false;
    if (this == obj)
      return true;
    return !(obj.GetType() != this.GetType()) && this.Equals((ThemeColorsContainer) obj);
  }

  public override int GetHashCode()
  {
    if (this.colors == null)
      return 0;
    HashCode hashCode = new HashCode();
    foreach (KeyValuePair<ThemeColor, Color> keyValuePair in (IEnumerable<KeyValuePair<ThemeColor, Color>>) this.colors)
    {
      ThemeColor themeColor;
      Color color;
      keyValuePair.Deconstruct(out themeColor, out color);
      ThemeColor key = themeColor;
      Color value = color;
      // Each key and its color are added in the map's enumeration order.
      hashCode.Add<ThemeColor>(key);
      hashCode.Add<Color>(value);
    }
    return hashCode.ToHashCode();
  }
}
