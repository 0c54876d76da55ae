/*
 * A vertical-line chart drawing that raises a one-shot alert when time reaches the line, either by
 * wall-clock time or when the leftTime value passed to Process moves past it. The Settings getter
 * builds the alert's editor, and the setter reads the edited values back into the properties and
 * line style. Process is polled by the caller: its first call only records a baseline, and later
 * calls compare that baseline and the current input against the line's tick position. After a
 * trigger both baselines are cleared, so the next call records a new baseline.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions.Misc;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.RendererAssets.Abstract;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class AlertVerticalLineDataCacheTool : VerticalLineDataCacheTool
{
  /// <summary>
  /// Baseline for TriggeredValue mode: the UTC ticks seen on the first Process call, with 0 meaning
  /// none recorded yet. It is not advanced on later calls.
  /// </summary>
  private long latestPreviousPlotTime;
  /// <summary>
  /// Baseline for OnBarClose mode: the leftTime seen on the first Process call, with 0 meaning none
  /// recorded yet.
  /// </summary>
  private long latestPlotTime;

  public bool Enabled { get; set; }

  public bool IsHovered { get; set; }

  public string AlertText { get; set; }

  public AlertVerticalLineCrossType CrossType { get; set; }

  public AlertPostExecutionType PostExecutionType { get; set; }

  /// <summary>
  /// Set only by ThemeChanged (accent colour) and by applying a LineOptions setting, so a
  /// user-chosen colour lasts until the next theme change.
  /// </summary>
  public Color LineColor { get; private set; }

  public const DrawingType DrawingID = DrawingType.AlertVerticalLine;

  public override DrawingType Type => DrawingID;

  public AlertVerticalLineDataCacheTool()
  {
    this.Enabled = true;
    this.CrossType = AlertVerticalLineCrossType.TriggeredValue;
    this.PostExecutionType = AlertPostExecutionType.Disable;
    this.latestPlotTime = 0L;
    this.latestPreviousPlotTime = 0L;
  }

  protected override void InitBlock()
  {
    base.InitBlock();
    this.Style = LineStyle.DashDot;
    this.StyleRay = LineStyle.DashDot;
  }

  public override void ThemeChanged(bool applyToTable)
  {
    base.ThemeChanged(applyToTable);
    this.LineColor = Application.Instance.Themes.SelectedTheme.AccentColor;
  }

  public override IList<SettingItem> Settings
  {
    get
    {
      // Of the base items, only Color and LineWidth stay visible. They lose their separator group
      // and are sorted to 20 and 30, and every other base item is hidden.
      IList<SettingItem> settings = base.Settings;
      SettingItem itemByName1 = settings.GetItemByName("Color");
      SettingItem itemByName2 = settings.GetItemByName("LineWidth");
      itemByName1.SeparatorGroup = (SettingItemSeparatorGroup) null;
      itemByName2.SeparatorGroup = (SettingItemSeparatorGroup) null;
      itemByName1.SortIndex = 20;
      itemByName2.SortIndex = 30;
      foreach (SettingItem settingItem in settings.Where<SettingItem>(i => i != itemByName1 && i != itemByName2))
        settingItem.VisibilityMode = VisibilityMode.Hidden;
      settings.Add((SettingItem) new SettingItemBooleanSwitcher("Enabled", this.Enabled, 0)
      {
        Text = "Enabled".localizeTool()
      });
      // The first point's time value is read as DateTime ticks and labelled UTC, so it has to be
      // within the DateTime tick range for this constructor to accept it.
      DateTime dateTime = DateTime.SpecifyKind(new DateTime((long) this.Points[0][0]), DateTimeKind.Utc);
      settings.Add((SettingItem) new SettingItemDateTime("Points_0_0", dateTime, 0)
      {
        Text = "plugins.tools.date-time",
        Format = (DatePickerFormat) 4
      });
      // The item values 1 and 2 are cast directly to and from the enums in the setter, so they
      // have to match those enums' numeric values.
      List<SelectItem> alertCrossTypes = new List<SelectItem>()
      {
        new SelectItem("plugins.tools.alert-type.triggered-value".localizeTool(), 1),
        new SelectItem("plugins.tools.alert-type.on-bar-close".localizeTool(), 2)
      };
      settings.Add((SettingItem) new SettingItemSelectorLocalized("CrossType", alertCrossTypes.GetItemByValue<int>((int) this.CrossType), alertCrossTypes, 40)
      {
        Text = "plugins.tools.cross-type".localizeTool()
      });
      List<SelectItem> alertPEList = new List<SelectItem>()
      {
        new SelectItem("plugins.tools.alert-pe-type.disable".localizeTool(), 1),
        new SelectItem("plugins.tools.alert-pe-type.delete".localizeTool(), 2)
      };
      settings.Add((SettingItem) new SettingItemSelectorLocalized("PostExecutionType", alertPEList.GetItemByValue<int>((int) this.PostExecutionType), alertPEList, 50)
      {
        Text = "plugins.tools.postexecution-type.title".localizeTool()
      });
      settings.Add((SettingItem) new SettingItemString("AlertText", this.AlertText, 60)
      {
        Text = "plugins.tools.alert-text.name".localizeTool()
      });
      // This editor item holds the colour, width and style shown to the user, and the setter
      // applies them back to both Style and StyleRay.
      LineOptions lineOptions = new LineOptions()
      {
        Color = this.LineColor,
        Width = this.Width,
        Enabled = true,
        LineStyle = this.Style,
        WithCheckBox = false
      };
      settings.Add((SettingItem) new SettingItemLineOptions("LineOptions", lineOptions, 70)
      {
        Text = "plugins.lineoptions.name".localizeTool()
      });
      return settings;
    }
    set
    {
      // The base settings are applied first, and each alert field is then changed only if its item
      // is present, so a partial list keeps the current values.
      base.Settings = value;
      SettingItem settingItem = value.GetItemByName("Enabled");
      if (settingItem != null)
        this.Enabled = (bool) settingItem.Value;
      settingItem = value.GetItemByName("Points_0_0");
      if (settingItem != null)
        this.Points[0][0] = ((DateTime) settingItem.Value).Ticks;
      settingItem = value.GetItemByName("CrossType");
      if (settingItem != null)
        this.CrossType = (AlertVerticalLineCrossType) (int) ((SelectItem) settingItem.Value).Value;
      settingItem = value.GetItemByName("PostExecutionType");
      if (settingItem != null)
        this.PostExecutionType = (AlertPostExecutionType) (int) ((SelectItem) settingItem.Value).Value;
      settingItem = value.GetItemByName("AlertText");
      if (settingItem != null)
        this.AlertText = (string) settingItem.Value;
      SettingsHolder settingsHolder = new SettingsHolder(value);
      // Stops when neither key is present. A "Color" item that is not a SettingItemLineOptions
      // passes this check but then fails the type test below, so no line style is applied.
      if (!settingsHolder.TryGetValue("LineOptions", out settingItem) && !settingsHolder.TryGetValue("Color", out settingItem))
        return;
      if (settingItem is SettingItemLineOptions settingItem1 && settingItem1.Value is LineOptions)
      {
        LineOptions lineOptions = settingItem1.Value as LineOptions;
        this.LineColor = lineOptions.Color;
        this.Style = lineOptions.LineStyle;
        this.StyleRay = lineOptions.LineStyle;
        this.Width = lineOptions.Width;
      }
    }
  }

  public override IList<SettingItem> DefaultSetting
  {
    get
    {
      // Enabled and PointToggleBar are dropped from the base defaults, so restoring defaults
      // leaves those two values unchanged.
      IList<SettingItem> defaultSetting = base.DefaultSetting;
      SettingItem itemByName = defaultSetting.GetItemByName("Enabled");
      if (itemByName != null)
        defaultSetting.Remove(itemByName);
      SettingItem settingItem = defaultSetting.GetItemByName("PointToggleBar");
      if (settingItem != null)
        defaultSetting.Remove(settingItem);
      return defaultSetting;
    }
  }

  /// <summary>
  /// Returns true at most once per arming. In TriggeredValue mode with the line at 1000 ticks, a
  /// first call at 900 stores 900, 950 gives false and 1005 fires. If the first call were at 1100,
  /// the stored 1100 is past 1000 and the test stays false. In OnBarClose mode with a first
  /// leftTime of 500, a repeat of 500 returns false, 800 gives false and 1200 fires.
  /// </summary>
  public bool Process(
    long leftTime,
    ICurrentDateTimeProvider dateTimeProvider,
    TradingPlatform.BusinessLayer.TimeZone timeZone,
    out string alertText,
    out string alertName)
  {
    alertText = string.Empty;
    alertName = string.Empty;
    long ticks = (long) this.Points[0][0];
    DateTime dateTime1 = dateTimeProvider.DateTimeUtcNow;
    long ticks1 = dateTime1.Ticks;
    bool flag1;
    if (this.CrossType == AlertVerticalLineCrossType.TriggeredValue)
    {
      if (this.latestPreviousPlotTime == 0L)
      {
        this.latestPreviousPlotTime = ticks1;
        return false;
      }
      flag1 = this.latestPreviousPlotTime <= ticks && ticks1 >= ticks;
    }
    else
    {
      if (this.latestPlotTime == 0L)
      {
        this.latestPlotTime = leftTime;
        return false;
      }
      if (this.latestPlotTime == leftTime)
        return false;
      flag1 = leftTime > ticks && this.latestPlotTime <= ticks;
    }
    if (!flag1)
      return false;
    // Clearing both baselines means the next call only records a new baseline, so the alert cannot
    // fire twice in a row from one reading.
    this.latestPlotTime = 0L;
    this.latestPreviousPlotTime = 0L;
    // OnBarClose reports the moment it was detected, and TriggeredValue reports the line's own
    // time. Either is converted from UTC into the requested time zone.
    long ticks2 = this.CrossType == AlertVerticalLineCrossType.OnBarClose ? ticks1 : ticks;
    DateTime dateTime2 = new DateTime(ticks2, DateTimeKind.Utc);
    DateTime time = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(dateTime2, timeZone);
    alertText = $"{"plugins.tools.triggered-at".localizeTool()} {time}!";
    alertName = "AlertVerticalLine";
    if (!string.IsNullOrEmpty(this.AlertText))
      alertText = alertText + Environment.NewLine + this.AlertText;
    return true;
  }
}
