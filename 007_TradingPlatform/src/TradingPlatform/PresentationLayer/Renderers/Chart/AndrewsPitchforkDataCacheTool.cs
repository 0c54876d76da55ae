/*
 * An Andrews pitchfork drawing with exactly three points and a ray by default, whose settings add
 * a style-only "Middle" line editor tied to StyleRay.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class AndrewsPitchforkDataCacheTool : DataCacheTool
{
  public override DrawingType Type => DrawingType.AndrewsPitchfork; // was (DrawingType) 9: another enum's number

  public AndrewsPitchforkDataCacheTool()
  {
    this.InitPoints(3);
    this.InitBlock();
  }

  protected override void InitBlock()
  {
    base.InitBlock();
    this.RayType = DrawingRayType.Ray;
  }

  public override int MinPointsCount => 3;

  public override int MaxPointsCount => 3;

  public override IList<SettingItem> Settings
  {
    get
    {
      IList<SettingItem> settings = base.Settings;
      // Colour, width and checkbox are switched off, so this item edits only the dash style and
      // writes it back to StyleRay.
      settings.Add((SettingItem) new SettingItemLineOptions("Middle", new LineOptions()
      {
        WithCheckBox = false,
        WithColor = false,
        WithNumeric = false,
        LineStyle = this.StyleRay
      }, 11)
      {
        Text = "Middle".localizeTool()
      });
      return settings;
    }
    set
    {
      base.Settings = value;
      SettingsHolder settingsHolder = new SettingsHolder(value);
      // StyleRay is changed only when the list has a "Middle" item.
      if (!settingsHolder.TryGetValue("Middle", out SettingItem settingItem))
        return;
      this.StyleRay = ((LineOptions) settingItem.Value).LineStyle;
    }
  }
}
