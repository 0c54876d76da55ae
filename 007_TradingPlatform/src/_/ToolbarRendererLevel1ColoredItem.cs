/*
 * Colors a level-one toolbar value according to a selectable coloring method. UpdateValue picks
 * text and background brushes in one of three ways: by comparing with the previous value, by the
 * value's sign, or with a fixed selected pair; any other method falls back to the default brushes.
 * Every color property rebuilds its brush when set, so the brushes that UpdateValue assigns always
 * match the configured colors. The Settings getter exposes the method selector and three color
 * pairs, with visibility tied to the chosen method. The Settings setter reads these back, and
 * theme changes reset the positive and negative text colors.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Level1Bar;
using 냤;

namespace 냤
{
  internal class ToolbarRendererLevel1ColoredItem : ToolbarRendererLevel1Item
  {
    /// <summary>
    /// Holds the previous value for the change-based method. It starts at 0.0, so a first positive
    /// value colors as a rise.
    /// </summary>
    private double lastValue;
    private 난.난낓 coloringMethod;
    private Color valuePositiveBackColor;
    private Color valueNegativeBackColor;
    private Color selectedColor;
    private Color selectedBackColor;
    private Color valuePositiveColor;
    private Color valueNegativeColor;
    private Brush valuePositiveBackBrush;
    private Brush valueNegativeBackBrush;
    private Brush selectedBrush;
    private Brush selectedBackBrush;
    private Brush valuePositiveBrush;
    private Brush valueNegativeBrush;

    /// <summary>
    /// Each id appends a fixed suffix to the item's Id, so several items can share one settings
    /// list without key clashes.
    /// </summary>
    private string ColoringMethodSettingId => this.Id + g.qf.냄넀();

    private string PositiveColorSettingId => this.Id + g.qf.냄냹();

    private string NegativeColorSettingId => this.Id + g.qf.냄넉();

    private string SelectedColorSettingId => this.Id + g.qf.냄낥();

    public Color ValuePositiveBackColor
    {
      get => this.valuePositiveBackColor;
      set
      {
        this.valuePositiveBackColor = value;
        // The brush is rebuilt here so that UpdateValue always paints with the current color.
        this.valuePositiveBackBrush = (Brush) new SolidBrush(this.valuePositiveBackColor);
      }
    }

    public Color ValueNegativeBackColor
    {
      get => this.valueNegativeBackColor;
      set
      {
        this.valueNegativeBackColor = value;
        this.valueNegativeBackBrush = (Brush) new SolidBrush(this.valueNegativeBackColor);
      }
    }

    public Color SelectedColor
    {
      get => this.selectedColor;
      set
      {
        this.selectedColor = value;
        this.selectedBrush = (Brush) new SolidBrush(this.selectedColor);
      }
    }

    public Color SelectedBackColor
    {
      get => this.selectedBackColor;
      set
      {
        this.selectedBackColor = value;
        this.selectedBackBrush = (Brush) new SolidBrush(this.selectedBackColor);
      }
    }

    public Color ValuePositiveColor
    {
      get => this.valuePositiveColor;
      set
      {
        this.valuePositiveColor = value;
        this.valuePositiveBrush = (Brush) new SolidBrush(this.valuePositiveColor);
      }
    }

    public Color ValueNegativeColor
    {
      get => this.valueNegativeColor;
      set
      {
        this.valueNegativeColor = value;
        this.valueNegativeBrush = (Brush) new SolidBrush(this.valueNegativeColor);
      }
    }

    public override void UpdateValue()
    {
      base.UpdateValue();
      // Coloring applies only to a present value. Every branch below unboxes it as double, so it
      // must be a boxed double.
      if (this.value == null)
        return;
      switch (this.coloringMethod)
      {
        // Compares with the previous value: 10.5 then 10.7 paints positive, 10.7 again paints
        // default, and 10.6 then paints negative. lastValue is updated only in this branch.
        case 난.난낓.낒냭넏:
          if ((double) this.value > this.lastValue)
          {
            this.valueFontBrush = this.valuePositiveBrush;
            this.valueBackgroundBrush = this.valuePositiveBackBrush;
          }
          else if ((double) this.value < this.lastValue)
          {
            this.valueFontBrush = this.valueNegativeBrush;
            this.valueBackgroundBrush = this.valueNegativeBackBrush;
          }
          else
          {
            this.valueFontBrush = this.defaultValueFontBrush;
            this.valueBackgroundBrush = this.defaultValueBackgroundBrush;
          }
          this.lastValue = (double) this.value;
          break;
        // Colors by sign alone, and zero uses the default brushes.
        case 난.난낓.낒냭냧:
          if ((double) this.value < 0.0)
          {
            this.valueFontBrush = this.valueNegativeBrush;
            this.valueBackgroundBrush = this.valueNegativeBackBrush;
            break;
          }
          if ((double) this.value > 0.0)
          {
            this.valueFontBrush = this.valuePositiveBrush;
            this.valueBackgroundBrush = this.valuePositiveBackBrush;
            break;
          }
          this.valueFontBrush = this.defaultValueFontBrush;
          this.valueBackgroundBrush = this.defaultValueBackgroundBrush;
          break;
        // Uses the selected pair whatever the value is.
        case 난.난낓.낒냭냪:
          this.valueFontBrush = this.selectedBrush;
          this.valueBackgroundBrush = this.selectedBackBrush;
          break;
        default:
          this.valueFontBrush = this.defaultValueFontBrush;
          this.valueBackgroundBrush = this.defaultValueBackgroundBrush;
          break;
      }
    }

    public override IList<SettingItem> Settings
    {
      get
      {
        List<SettingItem> settingItemList = new List<SettingItem>();
        settingItemList.AddRange((IEnumerable<SettingItem>) base.Settings);
        // The method selector is enabled only while the Visible setting is true.
        SettingItemRelationEnability rel = new SettingItemRelationEnability(this.VisibleSettingId, new object[1]
        {
          (object) true
        });
        List<SelectItem> list = new List<SelectItem>();
        // Adds one select item per enum member, keyed by its integer. The visibility relations
        // below filter this list by those integers.
        foreach (난.난낓 obj in Enum.GetValues(typeof (난.난낓)))
          list.Add(new SelectItem(obj.GetDescription(), (int) obj)
          {
            Text = obj.GetDescription().@_(providerName: g.qf.냄낼())
          });
        // The selected-color pair is keyed on method value 3 and on Visible being true, and the
        // two conditions are combined with Or.
        Dictionary<string, IEnumerable<object>> dictionary1 = new Dictionary<string, IEnumerable<object>>()
        {
          {
            this.ColoringMethodSettingId,
            (IEnumerable<object>) list.Where<SelectItem>((Func<SelectItem, bool>) (a => (int) a.Value == 3)).Cast<object>().ToList<object>()
          },
          {
            this.VisibleSettingId,
            (IEnumerable<object>) new List<object>() { (object) true }
          }
        };
        // The positive and negative pairs share one relation, keyed on method value 1 or 2 and on
        // Visible being true, also combined with Or.
        Dictionary<string, IEnumerable<object>> dictionary2 = new Dictionary<string, IEnumerable<object>>();
        dictionary2.Add(this.ColoringMethodSettingId, (IEnumerable<object>) list.Where<SelectItem>((Func<SelectItem, bool>) (a => (int) a.Value == 2 || (int) a.Value == 1)).Cast<object>().ToList<object>());
        dictionary2.Add(this.VisibleSettingId, (IEnumerable<object>) new List<object>()
        {
          (object) true
        });
        SettingItemRelationVisibility itemRelationVisibility1 = new SettingItemRelationVisibility(dictionary1)
        {
          MultipleRelationCondition = MultipleRelationCondition.Or
        };
        SettingItemRelationVisibility itemRelationVisibility2 = new SettingItemRelationVisibility((IDictionary<string, IEnumerable<object>>) dictionary2)
        {
          MultipleRelationCondition = MultipleRelationCondition.Or
        };
        // The initial selection is the list item whose integer matches the current method.
        settingItemList.Add((SettingItem) new SettingItemSelectorLocalized(this.ColoringMethodSettingId, (IEnumerable<SelectItem>) list.GetItemByValue<int>((int) this.coloringMethod), list)
        {
          Text = loc._(g.qf.낣냂(), providerName: g.qf.냄낼()),
          Relation = (SettingItemRelation) rel
        });
        // In each pair, Color1 is the text color and Color2 the background, which matches how the
        // setter reads them back.
        settingItemList.Add((SettingItem) new SettingItemPairColor(this.PositiveColorSettingId, new PairColor(this.ValuePositiveColor, this.ValuePositiveBackColor, loc._(g.qf.냔(), providerName: g.qf.냄낼()), loc._(g.qf.냦(), providerName: g.qf.냄낼())))
        {
          Text = loc._(g.qf.냄냥(), providerName: g.qf.냄낼()),
          Relation = (SettingItemRelation) itemRelationVisibility2
        });
        settingItemList.Add((SettingItem) new SettingItemPairColor(this.NegativeColorSettingId, new PairColor(this.ValueNegativeColor, this.ValueNegativeBackColor, loc._(g.qf.냔(), providerName: g.qf.냄낼()), loc._(g.qf.냦(), providerName: g.qf.냄낼())))
        {
          Text = loc._(g.qf.냄냽(), providerName: g.qf.냄낼()),
          Relation = (SettingItemRelation) itemRelationVisibility2
        });
        settingItemList.Add((SettingItem) new SettingItemPairColor(this.SelectedColorSettingId, new PairColor(this.SelectedColor, this.SelectedBackColor, loc._(g.qf.냔(), providerName: g.qf.냄낼()), loc._(g.qf.냦(), providerName: g.qf.냄낼())))
        {
          Text = loc._(g.qf.냄낝(), providerName: g.qf.냄낼()),
          Relation = (SettingItemRelation) itemRelationVisibility1
        });
        return (IList<SettingItem>) settingItemList;
      }
      set
      {
        // Base settings are applied first. Each own setting is read only if present, so a partial
        // list leaves the other fields unchanged.
        base.Settings = value;
        IDictionary<string, SettingItem> settingItems = (IDictionary<string, SettingItem>) new SettingsHolder(value);
        SettingItem settingItem;
        if (settingItems.TryGetValue(this.ColoringMethodSettingId, out settingItem))
          this.coloringMethod = (난.난낓) (int) ((SelectItem) settingItem.Value).Value;
        if (settingItems.TryGetValue(this.PositiveColorSettingId, out settingItem) && settingItem.Value is PairColor pairColor1)
        {
          this.ValuePositiveColor = pairColor1.Color1;
          this.ValuePositiveBackColor = pairColor1.Color2;
        }
        if (settingItems.TryGetValue(this.NegativeColorSettingId, out settingItem) && settingItem.Value is PairColor pairColor2)
        {
          this.ValueNegativeColor = pairColor2.Color1;
          this.ValueNegativeBackColor = pairColor2.Color2;
        }
        if (!settingItems.TryGetValue(this.SelectedColorSettingId, out settingItem) || !(settingItem.Value is PairColor pairColor3))
          return;
        this.SelectedColor = pairColor3.Color1;
        this.SelectedBackColor = pairColor3.Color2;
      }
    }

    public override void OnThemeChanged()
    {
      base.OnThemeChanged();
      // Only the positive and negative text colors follow the theme; backgrounds and the selected
      // pair keep their values.
      this.ValuePositiveColor = Application.Instance.Themes.SelectedTheme.BuyColor;
      this.ValueNegativeColor = Application.Instance.Themes.SelectedTheme.SellColor;
    }
  }
}
