/*
 * A two-point angled line drawing with an optional ray, text font and colour pair, and a stored
 * angle and distance. The Settings getter exposes these as editor items and the setter reads each
 * one back only when it is present. CurrentRayType turns the Ray flag and Angle into the ray
 * direction.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class AngledLineDataCacheTool : DataCacheTool
{
  public AngledLineDataCacheTool.DataFormat dataFormat = AngledLineDataCacheTool.DataFormat.Degree;

  public override DrawingType Type => DrawingType.AngledLine; // was (DrawingType) 45: another enum's number

  public int Angle { get; set; }

  public int Distance { get; set; }

  public bool Ray { get; set; }

  public AngledLineDataCacheTool()
  {
    // The label position is set before InitBlock, which may change it further.
    this.BilletPosition = DrawingBilletPosition.FloatingLeft;
    this.InitPoints(2);
    this.InitBlock();
  }

  public override IList<SettingItem> Settings
  {
    get
    {
      IList<SettingItem> settings = base.Settings;
      settings.Add((SettingItem) new SettingItemBoolean("BooleanSetting", this.Ray, 2)
      {
        Text = "BooleanSetting".localizeTool()
      });
      settings.Add((SettingItem) new SettingItemLineOptions("Middle", new LineOptions()
      {
        WithCheckBox = false,
        WithColor = false,
        WithNumeric = false,
        LineStyle = this.StyleRay
      }, 6)
      {
        Text = "Middle".localizeTool()
      });
      settings.Add((SettingItem) new SettingItemFont("Font", this.Font, 22)
      {
        Text = "plugins.common.font".localizeTool()
      });
      // Color1 is the font colour and Color2 the label background colour, and the setter unpacks
      // them in that order.
      settings.Add((SettingItem) new SettingItemPairColor("PairColor", new PairColor(this.FontColor, this.BilletColor, "tools.paircolorpanel.row1".localizeTool(), "tools.paircolorpanel.row2".localizeTool()), 32 /*0x20*/)
      {
        Text = "tools.popup.color".localizeTool()
      });
      // Angle and Distance are hidden items that only carry the values through save and load, with
      // no editor shown.
      settings.Add((SettingItem) new SettingItemInteger("Angle", this.Angle, 0)
      {
        VisibilityMode = VisibilityMode.Hidden
      });
      settings.Add((SettingItem) new SettingItemInteger("Distance", this.Distance, 0)
      {
        VisibilityMode = VisibilityMode.Hidden
      });
      return settings;
    }
    set
    {
      base.Settings = value;
      SettingsHolder settingsHolder = new SettingsHolder(value);
      if (settingsHolder.TryGetValue("BooleanSetting", out SettingItem settingItem))
        this.Ray = (bool) settingItem.Value;
      if (settingsHolder.TryGetValue("Middle", out settingItem))
        this.StyleRay = ((LineOptions) settingItem.Value).LineStyle;
      if (settingsHolder.TryGetValue("Font", out settingItem))
        this.Font = (Font) settingItem.Value;
      if (settingsHolder.TryGetValue("PairColor", out settingItem))
      {
        PairColor pairColor = (PairColor) settingItem.Value;
        this.FontColor = pairColor.Color1;
        this.BilletColor = pairColor.Color2;
      }
      if (settingsHolder.TryGetValue("Angle", out settingItem))
        this.Angle = (int) settingItem.Value;
      if (!settingsHolder.TryGetValue("Distance", out settingItem))
        return;
      this.Distance = (int) settingItem.Value;
    }
  }

  /// <summary>
  /// With Ray set, angles from -90 to 90 inclusive give a right ray, so 45 and -90 point right and
  /// 135 points left. Without Ray, the angle is not checked.
  /// </summary>
  internal DrawingRayType CurrentRayType()
  {
    if (!this.Ray)
      return DrawingRayType.NoRay;
    return this.Angle >= -90 && this.Angle <= 90 /*0x5A*/ ? DrawingRayType.RightRay : DrawingRayType.LeftRay;
  }

  public override int MinPointsCount => 2;

  public override int MaxPointsCount => 2;

  public enum DataFormat
  {
    None,
    Degree,
  }
}
