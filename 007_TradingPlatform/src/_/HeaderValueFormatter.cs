/*
 * Produces the text and brush for one header value, using the selected HeaderDataType and Symbol.
 * GetHeaderValue reads the matching symbol figure and formats it. For the change-style values it
 * then picks an up or down brush by sign or by comparison with the previous call's value. The
 * Settings property and GetSettings expose the coloring mode and color pair, and OnThemeChanged
 * replaces the colors with the theme's buy and sell colors. Changing HeaderDataType or Symbol
 * clears the stored previous value and brush, so the next comparison starts fresh.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using System.Drawing;

namespace 난
{
    class HeaderValueFormatter: ICustomizable, IThemeChanged, IDisposable
    {
        /// <summary>
        /// Each value is stored in settings as its int. GetSettings relies on this order, because
        /// it looks up values 1 and 2 (BySign and ByPrevious) to decide when the color pair is
        /// shown.
        /// </summary>
        private enum ColoringMode {
            [Description("None")]
            None,

            [Description("By sign")]
            BySign,

            [Description("By prev.")]
            ByPrevious,
        }

        /// <summary>
        /// Resetting here keeps ByPrevious from comparing a value of the new type against one of
        /// the old type.
        /// </summary>
        public 너.너냪 HeaderDataType {
            get {
                return headerDataType;
            }
            set {
                headerDataType = value;
                ResetState();
            }
        }

        public Symbol Symbol {
            get {
                return symbol;
            }
            set {
                symbol = value;
                ResetState();
            }
        }

        /// <summary>
        /// Holds the num computed by the last GetHeaderValue call that passed the early return;
        /// only ByPrevious coloring reads it.
        /// </summary>
        private double previousValue;
        private 너.너냪 headerDataType;
        private ColoringMode coloringMode;
        private Symbol symbol;
        private Color valueUpColor;
        private Brush valueUpBrush;
        private Color valueDownColor;
        private Brush valueDownBrush;
        /// <summary>
        /// Holds the brush chosen at the last strict rise or fall in ByPrevious mode; it is reused
        /// while the value stays equal.
        /// </summary>
        private Brush lastBrush;

        /// <summary>
        /// A new brush is built only when the color actually differs, so reapplying the same color
        /// keeps the existing brush.
        /// </summary>
        private Color ValueUpHeaderColor {
            get {
                return valueUpColor;
            }
            set {
                if (valueUpColor != value) {
                    valueUpColor = value;
                    valueUpBrush = new SolidBrush(value);
                }
            }
        }

        private Color ValueDownHeaderColor {
            get {
                return valueDownColor;
            }
            set {
                if (valueDownColor != value) {
                    valueDownColor = value;
                    valueDownBrush = new SolidBrush(value);
                }
            }
        }

        /// <summary>
        /// Colors stay at their defaults and both brushes stay null until Settings or
        /// OnThemeChanged assigns colors, so colored results are null brushes until then.
        /// </summary>
        public HeaderValueFormatter() {
            coloringMode = ColoringMode.BySign;
        }

        /// <summary>
        /// The getter builds a fresh list on every read, with no relation and no separator group.
        /// </summary>
        public IList<SettingItem> Settings {
            get {
                return GetSettings(null, null);
            }
            // Keys missing from the incoming list leave the current mode and colors unchanged.
            set {
                Dictionary<string, SettingItem> settingsHolder = new SettingsHolder(value);
                if (settingsHolder.TryGetValue(g.qf.냯낟(), out var item)) {
                    coloringMode = (ColoringMode)(int)((SelectItem)item.Value).Value;
                }
                if (settingsHolder.TryGetValue(g.qf.냯냆(), out item)) {
                    PairColor pairColor = (PairColor)item.Value;
                    ValueUpHeaderColor = pairColor.Color1;
                    ValueDownHeaderColor = pairColor.Color2;
                }
            }
        }

        /// <summary>
        /// Returns a mode selector and a color-pair item. The color item's visibility relation
        /// holds when the mode is BySign or ByPrevious, combined by Or with any relation the caller
        /// passes, which is inserted first.
        /// </summary>
        public IList<SettingItem> GetSettings(SettingItemRelation relation, SettingItemSeparatorGroup separatorGroup) {
            List<SettingItem> list = new List<SettingItem>();
            List<SelectItem> list2 = new List<SelectItem>
            {
                new SelectItem(ColoringMode.None.GetDescription(), (int)ColoringMode.None),
                new SelectItem(ColoringMode.BySign.GetDescription(), (int)ColoringMode.BySign),
                new SelectItem(ColoringMode.ByPrevious.GetDescription(), (int)ColoringMode.ByPrevious)
            };
            list.Add(new SettingItemSelectorLocalized(g.qf.냯낟(), new SelectItem(coloringMode.GetDescription(), (int)coloringMode), list2, 0) {
                Text = loc._(g.qf.냯냘(), null, g.qf.냯날()),
                SeparatorGroup = separatorGroup,
                Relation = relation
            });
            SettingItemRelationVisibility settingItemRelationVisibility = new SettingItemRelationVisibility(g.qf.냯낟(), new object[2] {
                list2.GetItemByValue(1),
                list2.GetItemByValue(2)
            });
            SettingItemMultipleRelation settingItemMultipleRelation = new SettingItemMultipleRelation(new SettingItemRelation[1] { settingItemRelationVisibility }) {
                MultipleRelationCondition = MultipleRelationCondition.Or
            };
            if (relation != null) {
                settingItemMultipleRelation.InsertRelation(0, relation);
            }
            list.Add(new SettingItemPairColor(g.qf.냯냆(), new PairColor(ValueUpHeaderColor, ValueDownHeaderColor, g.qf.냯남(), g.qf.냯낺()), 0) {
                Text = loc._(g.qf.낒냚(), null, g.qf.냯날()),
                SeparatorGroup = separatorGroup,
                Relation = settingItemMultipleRelation
            });
            return list;
        }

        /// <summary>
        /// Returns an empty string and a null brush when no data type is set or there is no symbol.
        /// Only the values that set flag can be colored; the others are always returned with a null
        /// brush.
        /// </summary>
        public (string, Brush) GetHeaderValue() {
            string item = string.Empty;
            double num = 0.0;
            Brush brush = null;
            bool flag = false;
            if (HeaderDataType == default(너.너냪) || Symbol == null) {
                lastBrush = null;
                return (item, lastBrush);
            }
            switch (HeaderDataType) {
            case 너.너냪.낒냶냉:
                num = Symbol.GetRange();
                if (!num.IsNanOrDefault()) {
                    item = Symbol.FormatPrice(num);
                }
                break;
            // No text is set here, so the fallback below shows num.ToString() or the placeholder.
            case 너.너냪.낒냶냰:
                num = Symbol.GetTickRange();
                break;
            case 너.너냪.낒냶넆:
                num = Symbol.Change;
                if (!num.IsNanOrDefault()) {
                    item = symbol.FormatPrice(num);
                    flag = true;
                }
                break;
            case 너.너냪.낒냶냺:
                num = Symbol.ChangePercentage;
                if (!num.IsNanOrDefault()) {
                    // A value such as -0.004 is clamped to zero so it formats as zero and gets no
                    // color under BySign, instead of showing as a negative zero.
                    if (num < 0.0 && num > -0.01) {
                        num = 0.0;
                    }
                    item = num.Format(2, false);
                    flag = true;
                }
                break;
            case 너.너냪.낒냶냨:
                num = Symbol.GetTickChange();
                if (!num.IsNanOrDefault()) {
                    item = num.ToString();
                    flag = true;
                }
                break;
            }
            // The fallback runs when a case produced no text. If num.IsNanOrDefault() holds, the
            // placeholder text from g.qf.낣냔() is used and coloring is cancelled; otherwise the raw
            // number is shown.
            if (string.IsNullOrEmpty(item) && HeaderDataType != default(너.너냪)) {
                if (num.IsNanOrDefault()) {
                    item = g.qf.낣냔();
                    flag = false;
                }
                else {
                    item = num.ToString();
                }
            }
            // Under BySign, zero gets no brush. Under ByPrevious, a rise from 1.5 to 2.0 picks the
            // up brush and stores it; another 2.0 then returns that same brush.
            if (flag) {
                switch (coloringMode) {
                case ColoringMode.BySign:
                    if (num > 0.0) {
                        brush = valueUpBrush;
                    }
                    else if (num < 0.0) {
                        brush = valueDownBrush;
                    }
                    break;
                case ColoringMode.ByPrevious:
                    if (num > previousValue) {
                        brush = (lastBrush = valueUpBrush);
                    }
                    else if (num < previousValue) {
                        brush = (lastBrush = valueDownBrush);
                    }
                    else {
                        brush = lastBrush;
                    }
                    break;
                }
            }
            // The value is stored on every call past the early return, whatever the mode, so
            // switching to ByPrevious compares against the latest value.
            previousValue = num;
            return (item, brush);
        }

        private void ResetState() {
            previousValue = 0.0;
            lastBrush = null;
        }

        /// <summary>
        /// Overwrites any colors loaded from settings with the selected theme's buy and sell
        /// colors.
        /// </summary>
        public void OnThemeChanged() {
            ValueUpHeaderColor = Application.Instance.Themes.SelectedTheme.BuyColor;
            ValueDownHeaderColor = Application.Instance.Themes.SelectedTheme.SellColor;
        }

        /// <summary>
        /// Only the two owned brushes are disposed; lastBrush always points to one of them or to
        /// null.
        /// </summary>
        public void Dispose() {
            valueUpBrush?.Dispose();
            valueDownBrush?.Dispose();
        }
    }
}
