/*
 * Keeps the label options of a cross-line chart tool, with one set for its vertical line and one
 * for its horizontal line, and exchanges them with the settings UI. The constructor sets the label
 * defaults and asks the base class for one point. The Settings getter starts from the base list
 * and appends a font item, a colour pair, a vertical-label group and a horizontal-label group,
 * where relations on other items enable or disable some items. The setter passes the same list to
 * the base and then copies each item it finds by name back into the fields, so the getter and
 * setter must use the same key strings. GetLocalizedFormatName produces the display text for each
 * label data format and builds the combined formats from the two simple ones.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Implements cross line cache drawing tool.
    /// </summary>
    public class CrossLineDataCacheTool : DataCacheTool
    {
        /// <summary>
        /// Vertical-label state behind the Vertical* properties; only the vertical label has a
        /// rotation field, and the horizontal label has no matching one.
        /// </summary>
        private bool vertLabelVisible;
        private LabelBasedLineDataCacheTool.LineLabelDataFormat vertLabelDataFormat;
        private LabelBasedLineDataCacheTool.LineLabelPosition vertLabelPosition;
        private LabelBasedLineDataCacheTool.LineLabelRotation vertLabelRotation;
        private bool horLabelVisible;
        private LabelBasedLineDataCacheTool.LineLabelDataFormat horLabelDataFormat;
        private LabelBasedLineDataCacheTool.LineLabelPosition horLabelPosition;
        /// <summary>
        /// Custom label texts start as null until assigned, and the Settings setter stores null
        /// when the incoming item carries no value.
        /// </summary>
        private string horCustomText;
        private string vertCustomText;

        /// <summary>
        /// <inheritdoc cref="DrawingTool.Type"/>
        /// </summary>
        public override DrawingType Type => DrawingType.CrossLine;

        /// <summary>
        /// Gets or sets vertical label visibility
        /// </summary>
        public bool VerticalShowLabel
        { get => vertLabelVisible; set => vertLabelVisible = value; }

        /// <summary>
        /// Gets or sets vertical label data format
        /// </summary>
        public LabelBasedLineDataCacheTool.LineLabelDataFormat VerticalLabelDataFormat
        { get => vertLabelDataFormat; set => vertLabelDataFormat = value; }

        /// <summary>
        /// Gets or sets vertical label position
        /// </summary>
        public LabelBasedLineDataCacheTool.LineLabelPosition VerticalLabelAlignment
        { get => vertLabelPosition; set => vertLabelPosition = value; }

        /// <summary>
        /// Gets or sets vertical label rotation
        /// </summary>
        public LabelBasedLineDataCacheTool.LineLabelRotation VerticalLabelRotation
        { get => vertLabelRotation; set => vertLabelRotation = value; }

        /// <summary>
        /// Gets or sets horizontal label visibility
        /// </summary>
        public bool HorizontalShowLabel
        { get => horLabelVisible; set => horLabelVisible = value; }

        /// <summary>
        /// Gets or sets horizontal label data format
        /// </summary>
        public LabelBasedLineDataCacheTool.LineLabelDataFormat HorizontalLabelDataFormat
        { get => horLabelDataFormat; set => horLabelDataFormat = value; }

        /// <summary>
        /// Gets or sets horizontal label position
        /// </summary>
        public LabelBasedLineDataCacheTool.LineLabelPosition HorizontalLabelAlignment
        { get => horLabelPosition; set => horLabelPosition = value; }

        /// <summary>
        /// Gets or sets vertical custom label text
        /// </summary>
        public string VerticalCustomText
        { get => vertCustomText; set => vertCustomText = value; }

        /// <summary>
        /// Gets or sets horizontal custom label text
        /// </summary>
        public string HorizontalCustomText
        { get => horCustomText; set => horCustomText = value; }

        /// <summary>
        /// Initializes a new instance of the <see cref="CrossLineDataCacheTool"/> class.
        /// </summary>
        public CrossLineDataCacheTool()
        {
            // Both labels start visible, but the data formats are not set here, so they keep the
            // enum's default value until a property or the Settings setter assigns one.
            VerticalShowLabel = true;
            // The vertical label defaults to Vertical rotation and BottomLeft alignment.
            VerticalLabelRotation = LabelBasedLineDataCacheTool.LineLabelRotation.Vertical;
            VerticalLabelAlignment = LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft;

            // The horizontal label defaults to TopRight alignment and has no rotation to set.
            HorizontalShowLabel = true;
            HorizontalLabelAlignment = LabelBasedLineDataCacheTool.LineLabelPosition.TopRight;

            // Asks the base class to set up storage for a single point.
            InitPoints(1);
        }

        /// <summary>
        /// <inheritdoc cref="DrawingTool.Settings"/>
        /// </summary>
        public override IList<SettingItem> Settings
        {
            // Each read builds fresh setting items from the current field values, so property
            // changes made between reads show up on the next read.
            get
            {
                // Base items come first, and everything below is appended to the list the base
                // returns.
                IList<SettingItem> settings = base.Settings;

                // The trailing number on each item is a sort index: font uses 8, colours 9, the
                // vertical group 10 to 40 and the horizontal group 70 to 100.
                settings.Add(new SettingItemFont(nameof(LocalizableToolSettings.Constants.Font), Font, 8)
                {
                    Text = loc._(LocalizableToolSettings.Constants.FontProperties),
                });

                // Color1 carries FontColor and Color2 carries BilletColor, and the setter unpacks
                // them in the same order; changing the order only here would swap the two colours
                // when settings are applied.
                settings.Add(new SettingItemPairColor(nameof(LocalizableToolSettings.Constants.PairColor),
                        new PairColor(FontColor, BilletColor, loc._(LocalizableToolSettings.Constants.BgPairColor1), loc._(LocalizableToolSettings.Constants.BgPairColor2)), 9)
                {
                    Text = loc._(LocalizableToolSettings.Constants.Colors),
                });

                // Items that share this separator group appear under one label heading. The
                // vertical items use constant names such as ShowLabel and DataFormat as keys,
                // while the horizontal items use property names, so the two groups never share a
                // key.
                var vertLabelSeparatorGroup = new SettingItemSeparatorGroup(LocalizableToolSettings.Constants.Label, 10);
                // The ShowLabel key is what the vertical relations below watch, and the setter
                // reads it back into VerticalShowLabel.
                settings.Add(new SettingItemBooleanSwitcher(nameof(LocalizableToolSettings.Constants.ShowLabel),
                        VerticalShowLabel, 10)
                {
                    Text = loc._(LocalizableToolSettings.Constants.FontShow),
                    SeparatorGroup = vertLabelSeparatorGroup,
                });

                // One relation object is shared by the vertical format, position and rotation
                // selectors, so they are enabled only while the ShowLabel switch is true.
                var vertLabelEnabilityCondition = new SettingItemRelationEnability(nameof(LocalizableToolSettings.Constants.ShowLabel), true);

                // Display names come from GetLocalizedFormatName. A combined entry joins the two
                // simple names with " + " in enum-name order, for example ValueAndCustomText gives
                // the Value name, then " + ", then the custom text name. Each item's numeric value
                // is the enum value cast to int.
                List<SelectItem> vertLabelDataFormatItems = new()
                {
                    new SelectItem(GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat.Value), (int)LabelBasedLineDataCacheTool.LineLabelDataFormat.Value),
                    new SelectItem(GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomText), (int)LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomText),
                    new SelectItem(GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat.ValueAndCustomText), (int)LabelBasedLineDataCacheTool.LineLabelDataFormat.ValueAndCustomText),
                    new SelectItem(GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomTextAndValue), (int)LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomTextAndValue),
                };
                // GetItemByValue finds the item whose value equals the current format cast to int,
                // and that item becomes the initial selection.
                settings.Add(new SettingItemSelectorLocalized(nameof(LocalizableToolSettings.Constants.DataFormat),
                        vertLabelDataFormatItems.GetItemByValue((int)VerticalLabelDataFormat), vertLabelDataFormatItems, 20)
                {
                    Text = loc._(LocalizableToolSettings.Constants.LabelValueFormat),
                    SeparatorGroup = vertLabelSeparatorGroup,
                    Relation = vertLabelEnabilityCondition,
                });

                // The text area is enabled only when the DataFormat selection is one of the three
                // formats other than Value, which the Where filter keeps, and ShowLabel is true.
                var verticalLabelCustomTextSetting = new SettingItemBigTextArea(nameof(LocalizableToolSettings.Constants.CustomText), VerticalCustomText, 30)
                {
                    Text = loc._(LocalizableToolSettings.Constants.LabelCustomText),
                    SeparatorGroup = vertLabelSeparatorGroup,
                    Relation = new SettingItemRelationEnability(new Dictionary<string, IEnumerable<object>>
                    {
                        { nameof(LocalizableToolSettings.Constants.DataFormat), vertLabelDataFormatItems.Where(f => !f.Value.Equals((int)LabelBasedLineDataCacheTool.LineLabelDataFormat.Value)).ToArray() },
                        { nameof(LocalizableToolSettings.Constants.ShowLabel), new object[] { true } },
                    })
                    {
                        // And makes both dictionary entries required, so picking Value or hiding
                        // the label disables the custom text.
                        MultipleRelationCondition = MultipleRelationCondition.And,
                    },
                };
                settings.Add(verticalLabelCustomTextSetting);

                // Nine positions in three rows of top, middle and bottom; the horizontal group
                // builds its own copy of the same list.
                List<SelectItem> verticalLabelPositionItems = new()
                {
                    new SelectItem(loc._(LocalizableToolSettings.Constants.TopLeft), (int)LabelBasedLineDataCacheTool.LineLabelPosition.TopLeft),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.TopCenter), (int)LabelBasedLineDataCacheTool.LineLabelPosition.TopCenter),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.TopRight), (int)LabelBasedLineDataCacheTool.LineLabelPosition.TopRight),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.Left), (int)LabelBasedLineDataCacheTool.LineLabelPosition.Left),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.Center), (int)LabelBasedLineDataCacheTool.LineLabelPosition.Center),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.Right), (int)LabelBasedLineDataCacheTool.LineLabelPosition.Right),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.BottomLeft), (int)LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.BottomCenter), (int)LabelBasedLineDataCacheTool.LineLabelPosition.BottomCenter),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.BottomRight), (int)LabelBasedLineDataCacheTool.LineLabelPosition.BottomRight),
                };
                // The Position key is read back into VerticalLabelAlignment by the setter.
                settings.Add(new SettingItemSelectorLocalized(nameof(LocalizableToolSettings.Constants.Position),
                        verticalLabelPositionItems.GetItemByValue((int)VerticalLabelAlignment), verticalLabelPositionItems, 40)
                {
                    Text = loc._(LocalizableToolSettings.Constants.LabelPosition),
                    SeparatorGroup = vertLabelSeparatorGroup,
                    Relation = vertLabelEnabilityCondition,
                });

                // Only the vertical label offers a rotation choice, between Horizontal and
                // Vertical.
                List<SelectItem> verticalLabelRotationItems = new()
                {
                    new SelectItem(loc._(LocalizableToolSettings.Constants.Horizontal), (int)LabelBasedLineDataCacheTool.LineLabelRotation.Horizontal),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.Vertical), (int)LabelBasedLineDataCacheTool.LineLabelRotation.Vertical),
                };
                // The Rotation key is read back into VerticalLabelRotation by the setter.
                settings.Add(new SettingItemSelectorLocalized(nameof(LocalizableToolSettings.Constants.Rotation),
                        verticalLabelRotationItems.GetItemByValue((int)VerticalLabelRotation), verticalLabelRotationItems, 40)
                {
                    Text = loc._(LocalizableToolSettings.Constants.LabelRotation),
                    SeparatorGroup = vertLabelSeparatorGroup,
                    Relation = vertLabelEnabilityCondition,
                });

                // Opens the horizontal label group at sort index 70, after every vertical item.
                var horLabelSeparatorGroup = new SettingItemSeparatorGroup(nameof(LocalizableToolSettings.Constants.ShowLabel), 70);
                // Keyed by the property name HorizontalShowLabel, which is the string the
                // horizontal relations and the setter look up.
                settings.Add(new SettingItemBooleanSwitcher(nameof(HorizontalShowLabel),
                        HorizontalShowLabel, 70)
                {
                    Text = loc._(LocalizableToolSettings.Constants.FontShow),
                    SeparatorGroup = horLabelSeparatorGroup,
                });

                // Enables the horizontal format and position selectors only while
                // HorizontalShowLabel is true.
                var horLabelEnabilityCondition = new SettingItemRelationEnability(nameof(HorizontalShowLabel), true);

                // The same four formats as the vertical list, built separately so the horizontal
                // custom-text relation filters its own items.
                List<SelectItem> horLabelDataFormatItems = new()
                {
                    new SelectItem(GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat.Value), (int)LabelBasedLineDataCacheTool.LineLabelDataFormat.Value),
                    new SelectItem(GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomText), (int)LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomText),
                    new SelectItem(GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat.ValueAndCustomText), (int)LabelBasedLineDataCacheTool.LineLabelDataFormat.ValueAndCustomText),
                    new SelectItem(GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomTextAndValue), (int)LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomTextAndValue),
                };
                // The initial selection is the item matching HorizontalLabelDataFormat cast to
                // int.
                settings.Add(new SettingItemSelectorLocalized(nameof(HorizontalLabelDataFormat),
                        horLabelDataFormatItems.GetItemByValue((int)HorizontalLabelDataFormat), horLabelDataFormatItems, 80)
                {
                    Text = loc._(LocalizableToolSettings.Constants.LabelValueFormat),
                    SeparatorGroup = horLabelSeparatorGroup,
                    Relation = horLabelEnabilityCondition,
                });

                // Follows the same rule as the vertical custom text: enabled for any format except
                // Value, and only while the horizontal label is shown.
                settings.Add(new SettingItemBigTextArea(nameof(HorizontalCustomText), HorizontalCustomText, 90)
                {
                    Text = loc._(LocalizableToolSettings.Constants.LabelCustomText),
                    SeparatorGroup = horLabelSeparatorGroup,
                    Relation = new SettingItemRelationEnability(new Dictionary<string, IEnumerable<object>>
                    {
                        { nameof(HorizontalLabelDataFormat), horLabelDataFormatItems.Where(f => !f.Value.Equals((int)LabelBasedLineDataCacheTool.LineLabelDataFormat.Value)).ToArray() },
                        { nameof(HorizontalShowLabel), new object[] { true } },
                    })
                    {
                        // Both the format entry and the show-label entry must hold at once.
                        MultipleRelationCondition = MultipleRelationCondition.And,
                    },
                });

                List<SelectItem> horLabelPositionItems = new()
                {
                    new SelectItem(loc._(LocalizableToolSettings.Constants.TopLeft), (int)LabelBasedLineDataCacheTool.LineLabelPosition.TopLeft),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.TopCenter), (int)LabelBasedLineDataCacheTool.LineLabelPosition.TopCenter),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.TopRight), (int)LabelBasedLineDataCacheTool.LineLabelPosition.TopRight),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.Left), (int)LabelBasedLineDataCacheTool.LineLabelPosition.Left),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.Center), (int)LabelBasedLineDataCacheTool.LineLabelPosition.Center),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.Right), (int)LabelBasedLineDataCacheTool.LineLabelPosition.Right),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.BottomLeft), (int)LabelBasedLineDataCacheTool.LineLabelPosition.BottomLeft),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.BottomCenter), (int)LabelBasedLineDataCacheTool.LineLabelPosition.BottomCenter),
                    new SelectItem(loc._(LocalizableToolSettings.Constants.BottomRight), (int)LabelBasedLineDataCacheTool.LineLabelPosition.BottomRight),
                };

                // Keyed by HorizontalLabelAlignment, and the setter casts the chosen item's value
                // back to LineLabelPosition.
                settings.Add(new SettingItemSelectorLocalized(nameof(HorizontalLabelAlignment),
                        horLabelPositionItems.GetItemByValue((int)HorizontalLabelAlignment), horLabelPositionItems, 100)
                {
                    Text = loc._(LocalizableToolSettings.Constants.LabelPosition),
                    SeparatorGroup = horLabelSeparatorGroup,
                    Relation = horLabelEnabilityCondition,
                });

                // The returned list holds the base items followed by font, colours and the two
                // label groups.
                return settings;
            }

            // Applies an edited settings list. Only items present in the list change fields, and
            // any key that is absent leaves the current value unchanged.
            set
            {
                // The base reads its own items from the list before this class reads the rest.
                base.Settings = value;
                // SettingsHolder provides lookup of items by name over the incoming list.
                var hold = new SettingsHolder(value);

                // The font item's value is cast directly to Font.
                if (hold.TryGetValue(nameof(LocalizableToolSettings.Constants.Font), out SettingItem item))
                    Font = (Font)item.Value;

                if (hold.TryGetValue(nameof(LocalizableToolSettings.Constants.PairColor), out item))
                {
                    // The pair is unpacked in the order the getter packed it: Color1 to FontColor
                    // and Color2 to BilletColor.
                    PairColor pairColor = (PairColor)item.Value;
                    FontColor = pairColor.Color1;
                    BilletColor = pairColor.Color2;
                }

                // Vertical keys are the constant names and the horizontal keys below are property
                // names, matching what the getter wrote.
                if (hold.TryGetValue(nameof(LocalizableToolSettings.Constants.ShowLabel), out item))
                    VerticalShowLabel = (bool)item.Value;

                // A selector's value is a SelectItem whose Value is the enum as int; choosing
                // BottomLeft, for example, yields that item, which casts back to
                // LineLabelPosition.BottomLeft.
                if (hold.TryGetValue(nameof(LocalizableToolSettings.Constants.Position), out item))
                    VerticalLabelAlignment = (LabelBasedLineDataCacheTool.LineLabelPosition)((SelectItem)item.Value).Value;

                if (hold.TryGetValue(nameof(LocalizableToolSettings.Constants.Rotation), out item))
                    VerticalLabelRotation = (LabelBasedLineDataCacheTool.LineLabelRotation)((SelectItem)item.Value).Value;

                // Restores the vertical format chosen from the four-item list.
                if (hold.TryGetValue(nameof(LocalizableToolSettings.Constants.DataFormat), out item))
                    VerticalLabelDataFormat = (LabelBasedLineDataCacheTool.LineLabelDataFormat)((SelectItem)item.Value).Value;

                // The null-conditional call avoids calling ToString on a null value and stores
                // null instead.
                if (hold.TryGetValue(nameof(LocalizableToolSettings.Constants.CustomText), out item))
                    VerticalCustomText = item.Value?.ToString();

                // The horizontal switch is read under its property-name key.
                if (hold.TryGetValue(nameof(HorizontalShowLabel), out item))
                    HorizontalShowLabel = (bool)item.Value;

                if (hold.TryGetValue(nameof(HorizontalLabelAlignment), out item))
                    HorizontalLabelAlignment = (LabelBasedLineDataCacheTool.LineLabelPosition)((SelectItem)item.Value).Value;

                // Restores the horizontal format through the same int-to-enum cast used for the
                // vertical one.
                if (hold.TryGetValue(nameof(HorizontalLabelDataFormat), out item))
                    HorizontalLabelDataFormat = (LabelBasedLineDataCacheTool.LineLabelDataFormat)((SelectItem)item.Value).Value;

                // As with the vertical text, a null item value leaves HorizontalCustomText null.
                if (hold.TryGetValue(nameof(HorizontalCustomText), out item))
                    HorizontalCustomText = item.Value?.ToString();
            }
        }

        /// <summary>
        /// Gets localized name of specified label format
        /// </summary>
        /// <param name="format">Label format</param>
        /// <returns>Localized name</returns>
        protected virtual string GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat format) => format switch
        {
            LabelBasedLineDataCacheTool.LineLabelDataFormat.Value => loc._(LocalizableToolSettings.Constants.Value),
            LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomText => loc._(LocalizableToolSettings.Constants.CustomText),
            LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomTextAndValue => GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomText) + " + " + GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat.Value),
            LabelBasedLineDataCacheTool.LineLabelDataFormat.ValueAndCustomText => GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat.Value) + " + " + GetLocalizedFormatName(LabelBasedLineDataCacheTool.LineLabelDataFormat.CustomText),
            _ => string.Empty
        };
    }
}
