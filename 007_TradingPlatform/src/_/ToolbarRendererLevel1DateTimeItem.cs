/*
 * Shows a level-one date and time value in a format chosen through settings. UpdateValue lets the
 * base produce the text, then for one format member replaces it with the platform's long-time
 * formatting. The format is exposed as a localized selector and read back by its integer value.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Level1Bar;
using 냤;

namespace 냤
{
  internal class ToolbarRendererLevel1DateTimeItem : ToolbarRendererLevel1Item
  {
    private 난.Level1DateTimeFormat dateTimeFormat;

    private string DateTimeFormatSettingId => this.Id + g.qf.냄냈();

    public override void UpdateValue()
    {
      base.UpdateValue();
      if (this.value == null)
        return;
      // Only this format overrides the base text, and it needs the value to be a boxed DateTime.
      // Any other format keeps the text from base.UpdateValue.
      if (this.dateTimeFormat == 난.Level1DateTimeFormat.낒냭냇)
        this.ValueText = Core.Instance.TimeUtils.GetFormatedLongTime((DateTime) this.value);
    }

    public override IList<SettingItem> Settings
    {
      get
      {
        List<SettingItem> settingItemList = new List<SettingItem>();
        settingItemList.AddRange((IEnumerable<SettingItem>) base.Settings);
        SettingItemRelationEnability rel = new SettingItemRelationEnability(this.VisibleSettingId, new object[1]
        {
          (object) true
        });
        List<SelectItem> list = new List<SelectItem>();
        foreach (난.Level1DateTimeFormat obj in Enum.GetValues(typeof (난.Level1DateTimeFormat)))
          list.Add(new SelectItem(obj.GetDescription(), (int) obj)
          {
            Text = obj.GetDescription().@_(providerName: g.qf.냄낛())
          });
        settingItemList.Add((SettingItem) new SettingItemSelectorLocalized(this.DateTimeFormatSettingId, list.GetItemByValue<int>((int) this.dateTimeFormat), list)
        {
          Text = loc._(g.qf.냄냫(), providerName: g.qf.냄낛()),
          Relation = (SettingItemRelation) rel
        });
        return (IList<SettingItem>) settingItemList;
      }
      set
      {
        base.Settings = value;
        SettingItem settingItem;
        if (!new SettingsHolder(value).TryGetValue(this.DateTimeFormatSettingId, out settingItem))
          return;
        this.dateTimeFormat = (난.Level1DateTimeFormat) (int) ((SelectItem) settingItem.Value).Value;
      }
    }

    /// <summary>
    /// Always requests a resize, since the formatted text width can change from one value to the
    /// next.
    /// </summary>
    protected override bool NeedResize() => true;
  }
}
