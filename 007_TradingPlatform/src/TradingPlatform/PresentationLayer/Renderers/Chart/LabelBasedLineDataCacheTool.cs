/*
 * Abstract base for line drawings that carry a text label. Its settings getter adds a label group
 * to the base settings: a ShowLabel switch, optional format, custom-text, position and rotation
 * selectors, a font and a font/background color pair. The setter reads those values back. The
 * protected Use* flags decide which optional selectors appear; the constructor turns all of them
 * on. Enum values cross the settings as ints inside SelectItem objects. The setter skips any item
 * that is missing from the list, so a partial list leaves the other label values as they were.
 */
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract class LabelBasedLineDataCacheTool : DataCacheTool, IChartDrawingCustomText
    {
        /// <summary>
        /// Members are stored as their int values in SelectItem, so reordering them changes which
        /// saved value maps to which format. The selector here offers only the first four;
        /// PricePoints and LastValue are never listed.
        /// </summary>
        public enum LineLabelDataFormat
        {
            Value,
            CustomText,
            ValueAndCustomText,
            CustomTextAndValue,
            PricePoints,
            LastValue
        }

        /// <summary>
        /// The position selector lists only the nine Top/Middle/Bottom members; Left, Center and
        /// Right are not offered by this class.
        /// </summary>
        public enum LineLabelPosition
        {
            TopLeft,
            TopCenter,
            TopRight,
            MiddleLeft,
            MiddleCenter,
            MiddleRight,
            BottomLeft,
            BottomCenter,
            BottomRight,
            Left,
            Center,
            Right
        }

        public enum LineLabelRotation
        {
            Horizontal,
            Vertical
        }

        /// <summary>
        /// Read only by the Settings getter; a subclass can clear one of these to drop the matching
        /// selector from the dialog.
        /// </summary>
        protected bool UseCustomText { get; set; }
        protected bool UseRotation { get; set; }
        protected bool UseLabelPosition { get; set; }

        public bool ShowLabel { get; set; }
        public LineLabelDataFormat LabelDataFormat { get; set; }
        public LineLabelPosition LabelAlignment { get; set; }
        public LineLabelRotation LabelRotation { get; set; }
        public string CustomText { get; set; }

        public LabelBasedLineDataCacheTool()
        {
            ShowLabel = true;

            UseLabelPosition = true;
            UseCustomText = true;
            UseRotation = true;

            // LabelAlignment and LabelRotation keep their enum defaults, TopLeft and Horizontal.
            LabelDataFormat = LineLabelDataFormat.ValueAndCustomText;
        }

        public override System.Collections.Generic.IList<SettingItem> Settings
        {
            get
            {
                System.Collections.Generic.IList<SettingItem> settings = base.Settings;
                // The trailing numbers on the items in this group rise from 10 to 60, with
                // position and rotation both using 40.
                var groupLabel = new SettingItemSeparatorGroup(nameof(loc.SETTING_GROUP_LABEL), 10);
                settings.Add(new SettingItemBooleanSwitcher(nameof(ShowLabel), ShowLabel, 10)
                {
                    Text = loc._(nameof(loc.SHOW_LABEL), null, nameof(loc.SETTING_GROUP_LABEL)),
                    SeparatorGroup = groupLabel
                });
                // One shared relation enables the format, position, rotation, font and color items
                // only while ShowLabel is true.
                var enibilityRelation = new SettingItemRelationEnability(nameof(ShowLabel), [true]);
                if (UseCustomText)
                {
                    // The current LabelDataFormat is matched against these four values by
                    // GetItemByValue to pick the initial selection.
                    var formatDataItems = new System.Collections.Generic.List<SelectItem>
                    {
                        new SelectItem(GetLocalizedFormatName(LineLabelDataFormat.Value), (int)LineLabelDataFormat.Value),
                        new SelectItem(GetLocalizedFormatName(LineLabelDataFormat.CustomText), (int)LineLabelDataFormat.CustomText),
                        new SelectItem(GetLocalizedFormatName(LineLabelDataFormat.ValueAndCustomText), (int)LineLabelDataFormat.ValueAndCustomText),
                        new SelectItem(GetLocalizedFormatName(LineLabelDataFormat.CustomTextAndValue), (int)LineLabelDataFormat.CustomTextAndValue)
                    };
                    settings.Add(new SettingItemSelectorLocalized(nameof(LabelDataFormat), 
                        formatDataItems.GetItemByValue((int)LabelDataFormat),  formatDataItems, 20)
                    {
                        Text = loc._(nameof(loc.FORMAT_DATA), null, nameof(loc.SETTING_GROUP_LABEL)),
                        SeparatorGroup = groupLabel,
                        Relation = enibilityRelation
                    });
                    // Custom text has its own relation. MultipleRelationCondition.And requires
                    // both conditions: ShowLabel is on, and the format is any listed item other
                    // than Value. For example, CustomTextAndValue enables it, but Value disables
                    // it.
                    settings.Add(new SettingItemBigTextArea(nameof(CustomText), CustomText, 30)
                    {
                        Text = loc._(nameof(loc.CUSTOM_TEXT), null, nameof(loc.SETTING_GROUP_LABEL)),
                        SeparatorGroup = groupLabel,
                        Relation = new SettingItemRelationEnability(new System.Collections.Generic.Dictionary<string, System.Collections.Generic.IEnumerable<object>>
                        {
                            { nameof(LabelDataFormat),  formatDataItems.Where(a => !a.Value.Equals((int)LineLabelDataFormat.Value)).ToArray()},
                            { nameof(ShowLabel), new object[] { true } }
                        })
                        {
                            MultipleRelationCondition = MultipleRelationCondition.And,
                        }
                    });
                }
                if (UseLabelPosition)
                {
                    var labelPositionItems = new System.Collections.Generic.List<SelectItem>
                    {
                        new SelectItem(loc._(nameof(loc.LABEL_POSITION_TOP_LEFT), null, nameof(loc.SETTING_GROUP_LABEL)), (int)LineLabelPosition.TopLeft),
                        new SelectItem(loc._(nameof(loc.LABEL_POSITION_TOP_CENTER), null, nameof(loc.SETTING_GROUP_LABEL)), (int)LineLabelPosition.TopCenter),
                        new SelectItem(loc._(nameof(loc.LABEL_POSITION_TOP_RIGHT), null, nameof(loc.SETTING_GROUP_LABEL)), (int)LineLabelPosition.TopRight),
                        new SelectItem(loc._(nameof(loc.LABEL_POSITION_MIDDLE_LEFT), null, nameof(loc.SETTING_GROUP_LABEL)), (int)LineLabelPosition.MiddleLeft),
                        new SelectItem(loc._(nameof(loc.LABEL_POSITION_MIDDLE_CENTER), null, nameof(loc.SETTING_GROUP_LABEL)), (int)LineLabelPosition.MiddleCenter),
                        new SelectItem(loc._(nameof(loc.LABEL_POSITION_MIDDLE_RIGHT), null, nameof(loc.SETTING_GROUP_LABEL)), (int)LineLabelPosition.MiddleRight),
                        new SelectItem(loc._(nameof(loc.LABEL_POSITION_BOTTOM_LEFT), null, nameof(loc.SETTING_GROUP_LABEL)), (int)LineLabelPosition.BottomLeft),
                        new SelectItem(loc._(nameof(loc.LABEL_POSITION_BOTTOM_CENTER), null, nameof(loc.SETTING_GROUP_LABEL)), (int)LineLabelPosition.BottomCenter),
                        new SelectItem(loc._(nameof(loc.LABEL_POSITION_BOTTOM_RIGHT), null, nameof(loc.SETTING_GROUP_LABEL)), (int)LineLabelPosition.BottomRight)
                    };
                    // The current LabelAlignment picks the initial item by its int value among the
                    // nine positions.
                    settings.Add(new SettingItemSelectorLocalized(nameof(LabelAlignment), 
                        labelPositionItems.GetItemByValue((int)LabelAlignment), labelPositionItems, 40)
                    {
                        Text = loc._(nameof(loc.LABEL_POSITION), null, nameof(loc.SETTING_GROUP_LABEL)),
                        SeparatorGroup = groupLabel,
                        Relation = enibilityRelation
                    });
                }
                if (UseRotation)
                {
                    var labelRotationItems = new System.Collections.Generic.List<SelectItem>
                    {
                        new SelectItem(loc._(nameof(loc.LABEL_HORIZONTAL), null, nameof(loc.SETTING_GROUP_LABEL)), (int)LineLabelRotation.Horizontal),
                        new SelectItem(loc._(nameof(loc.LABEL_VERTICAL), null, nameof(loc.SETTING_GROUP_LABEL)), (int)LineLabelRotation.Vertical)
                    };
                    // Two choices; the current LabelRotation picks the initial item by its int
                    // value.
                    settings.Add(new SettingItemSelectorLocalized(nameof(LabelRotation), 
                        labelRotationItems.GetItemByValue((int)LabelRotation), labelRotationItems, 40)
                    {
                        Text = loc._(nameof(loc.LABEL_ROTATION), null, nameof(loc.SETTING_GROUP_LABEL)),
                        SeparatorGroup = groupLabel,
                        Relation = enibilityRelation
                    });
                }
                // Font is not tied to any Use* flag, so every subclass gets it, enabled only while
                // ShowLabel is on.
                settings.Add(new SettingItemFont(nameof(Font), Font, 50)
                {
                    Text = loc._(nameof(loc.FONT), null, nameof(loc.SETTING_GROUP_LABEL)),
                    SeparatorGroup = groupLabel,
                    Relation = enibilityRelation
                });
                // One pair item carries two colors under the FontColor name: Color1 is the font
                // and Color2 the background (BilletColor). The setter splits them back in the same
                // order.
                settings.Add(new SettingItemPairColor(nameof(FontColor),
                    new PairColor(FontColor, BilletColor, loc._("Font", null, nameof(loc.SETTING_GROUP_LABEL)), loc._("Background", null, nameof(loc.SETTING_GROUP_LABEL))), 60)
                {
                    Text = loc._(nameof(loc.COLOR), null, nameof(loc.SETTING_GROUP_LABEL)),
                    SeparatorGroup = groupLabel,
                    Relation = enibilityRelation
                });
                return settings;
            }
            set
            {
                // The base reads its own items first; then each label item is applied only if the
                // list contains it.
                base.Settings = value;
                var settingsHolder = new SettingsHolder(value);
                if (settingsHolder.TryGetValue(nameof(ShowLabel), out SettingItem item))
                {
                    ShowLabel = (bool)item.Value;
                }
                if (settingsHolder.TryGetValue(nameof(Font), out item))
                {
                    Font = (Font)item.Value;
                }
                if (settingsHolder.TryGetValue(nameof(FontColor), out item))
                {
                    var labelColor = (PairColor)item.Value;
                    FontColor = labelColor.Color1;
                    BilletColor = labelColor.Color2;
                }
                if (settingsHolder.TryGetValue(nameof(LabelAlignment), out item))
                {
                    // Selector items come back as a SelectItem whose Value holds the enum's int,
                    // which is cast straight back to the enum.
                    LabelAlignment = (LineLabelPosition)((SelectItem)item.Value).Value;
                }
                if (settingsHolder.TryGetValue(nameof(LabelRotation), out item))
                {
                    LabelRotation = (LineLabelRotation)((SelectItem)item.Value).Value;
                }
                if (settingsHolder.TryGetValue(nameof(LabelDataFormat), out item))
                {
                    LabelDataFormat = (LineLabelDataFormat)((SelectItem)item.Value).Value;
                }
                if (settingsHolder.TryGetValue(nameof(CustomText), out item))
                {
                    // A null value leaves CustomText null rather than empty.
                    CustomText = item.Value?.ToString();
                }
            }
        }

        /// <summary>
        /// Получить локализованное название формата для отображения метки, поставляемых данных
        /// </summary>
        protected virtual string GetLocalizedFormatName(LineLabelDataFormat format)
        {
            // Combined formats build on the single ones, so ValueAndCustomText reads as the
            // localized Value name, then " + ", then the localized custom-text name. The two
            // combined formats differ only in order. Any other format, such as PricePoints or
            // LastValue, yields an empty string unless a subclass overrides this.
            return format switch
            {
                LineLabelDataFormat.Value => loc._(nameof(loc.VALUE), null, nameof(loc.SETTING_GROUP_LABEL)),
                LineLabelDataFormat.CustomText => loc._(nameof(loc.CUSTOM_TEXT), null, nameof(loc.SETTING_GROUP_LABEL)),
                LineLabelDataFormat.CustomTextAndValue => $"{GetLocalizedFormatName(LineLabelDataFormat.CustomText)} + {GetLocalizedFormatName(LineLabelDataFormat.Value)}",
                LineLabelDataFormat.ValueAndCustomText => $"{GetLocalizedFormatName(LineLabelDataFormat.Value)} + {GetLocalizedFormatName(LineLabelDataFormat.CustomText)}",
                _ => string.Empty,
            };
        }
    }
}
