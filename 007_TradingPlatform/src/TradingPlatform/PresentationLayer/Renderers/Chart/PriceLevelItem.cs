/*
 * Models one configurable horizontal price level on a chart, plus the placement of its text label
 * relative to the level's screen Y. PriceLevelItem holds the label, marker and line appearance,
 * rebuilds its brushes and pen from the selected theme, and exposes all of it as a list of
 * SettingItem objects whose keys are suffixed with the item id. Assigning a list back to Settings
 * reads only the keys it finds and leaves everything else as it was. PriceLevelLabelItem keeps a
 * link to its PriceLevelItem and turns its Type, Y, Height and a fixed gap into the label's top
 * and bottom edges.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class PriceLevelLabelItem
    {
        public PriceLevelItem PriceLevelItem { get; }

        /// <summary>
        /// Chooses the side of Y the label sits on: High, PrevClose and PrevHigh place it above the
        /// level, while Low and PrevLow place it below.
        /// </summary>
        public HighLowType Type;
        public int LeftBorder;
        public int RightBorder;
        public string Text;
        public int Y;
        public bool IsHover;
        public int Height;
        public bool isShown = false;

        /// <summary>
        /// Gap in pixels kept between the level's Y and the nearest edge of the label. Both GetYTop
        /// and GetYBottom use it.
        /// </summary>
        public int deltaY = 5;

        public PriceLevelLabelItem(HighLowType type, PriceLevelItem priceLevelItem, int LeftBorder, int RightBorder, int height, string text, int y)
        {
            this.PriceLevelItem = priceLevelItem;

            this.Type = type;
            this.LeftBorder = LeftBorder;
            this.RightBorder = RightBorder;
            this.Height = height;
            this.Text = text;
            this.Y = y;
        }

        /// <summary>
        /// Top edge of the label. With Y = 100, Height = 14 and deltaY = 5, a High label gets 100 -
        /// 5 - 14 = 81 and a Low label gets 100 + 5 = 105. A Type not listed in the switch returns
        /// 0.
        /// </summary>
        public int GetYTop()
        {
            int yTop = 0;
            switch (Type)
            {
                case HighLowType.High:
                case HighLowType.PrevClose:
                case HighLowType.PrevHigh:
                    yTop = Y - deltaY - Height;
                    break;
                case HighLowType.Low:
                case HighLowType.PrevLow:
                    yTop = Y + deltaY;
                    break;
            }
            return yTop;
        }
        /// <summary>
        /// Bottom edge, matching GetYTop. With the same numbers, a High label ends at 95, just
        /// above the gap, and a Low label ends at 119. A Type not listed returns 0.
        /// </summary>
        public int GetYBottom()
        {
            int yBottom = 0;
            switch (Type)
            {
                case HighLowType.High:
                case HighLowType.PrevClose:
                case HighLowType.PrevHigh:
                    yBottom = Y - deltaY;
                    break;
                case HighLowType.Low:
                case HighLowType.PrevLow:
                    yBottom = Y + deltaY + Height;
                    break;
            }
            return yBottom;
        }
    }

    /// <summary>
    /// Represents a price level item that can be displayed on the chart.
    /// </summary>
    public class PriceLevelItem : ICustomizable, IThemeChanged, ILocalizable
    {
        /// <summary>
        /// Setting the color also creates a new LabelBrush, so the brush always matches the color.
        /// The same holds for MarkerBackColor and MarkerFontColor with their brushes.
        /// </summary>
        public Color LabelBackColor
        {
            get => labelBackColor;
            private set
            {
                labelBackColor = value;
                LabelBrush = new SolidBrush(value);
            }
        }

        public SolidBrush LabelBrush { get; private set; }

        public Color LabelFontColor { get; private set; }

        public Font LabelFont { get; private set; }

        public Color MarkerBackColor
        {
            get => markerBackColor;
            private set
            {
                markerBackColor = value;
                MarkerBackBrush = new SolidBrush(value);
            }
        }

        public SolidBrush MarkerBackBrush { get; private set; }

        public Color MarkerFontColor
        {
            get => markerFontColor;
            private set
            {
                markerFontColor = value;
                MarkerFontBrush = new SolidBrush(value);
            }
        }

        public SolidBrush MarkerFontBrush { get; private set; }

        public NativeAlignment LabelAlignment { get; private set; }

        public LabelVerticalPosition LabelPosition { get; set; }

        /// <summary>
        /// Values outside 0..100 are ignored and the previous offset is kept. This matches the
        /// Minimum and Maximum of the offset setting offered in Settings.
        /// </summary>
        public int LabelOffset
        {
            get => labelOffset;
            set => labelOffset = value >= 0 && value <= 100 ? value : labelOffset;
        }

        public LineStyle LineStyle { get; private set; }

        public int LineWidth { get; private set; }

        public Pen LinePen { get; private set; }

        public bool IsActive { get; set; }

        public bool IsMarkerVisible { get; set; }

        public int SortIndex { get; set; }

        public string VisualName { get; private set; }

        public string CustomLabel { get; private set; }

        public LabelDataFormat LabelDataFormat { get; private set; }

        public string Label { get; private set; }

        /// <summary>
        /// Suffix added to every setting key, so several price levels can share one settings list
        /// without their keys clashing.
        /// </summary>
        private string id;
        /// <summary>
        /// Text before localization. Localize turns it into the public Label.
        /// </summary>
        private string label;
        private int labelOffset;
        private Color labelBackColor;
        private Color markerBackColor;
        private Color markerFontColor;

        /// <summary>
        /// Creates an instance of <see cref="PriceLevelItem"/>.
        /// </summary>
        /// <param name="id">Unique id of the item</param>
        /// <param name="visualName">Human-readable item name</param>
        /// <param name="label">Label text</param>
        public PriceLevelItem(string id, string visualName, string label)
        {
            this.id = id;
            VisualName = visualName;
            this.label = label;

            // Must be set before OnThemeChanged, which styles the new LinePen with the current
            // LineStyle.
            LineStyle = LineStyle.Solid;

            // Fills the colors, brushes, font and pen from the selected theme.
            OnThemeChanged();

            SortIndex = 0;

            labelOffset = 0;

            LabelAlignment = NativeAlignment.Near;
            LabelPosition = LabelVerticalPosition.Above;
            LabelDataFormat = LabelDataFormat.LabelAndValue;

            // Runs last, after all other defaults are in place.
            Localize();
        }

        /// <summary>
        /// Resets both label colors, both marker colors, the font and the pen from the selected
        /// theme. This overwrites any colors or font loaded through Settings. The new pen takes the
        /// accent color and keeps the current LineStyle.
        /// </summary>
        public void OnThemeChanged()
        {
            LabelFontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            LabelBackColor = Application.Instance.Themes.SelectedTheme.AccentColor;

            MarkerFontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            MarkerBackColor = Application.Instance.Themes.SelectedTheme.AccentColor;

            LabelFont = new Font(Resources.Fonts.Regular9F, FontStyle.Regular);

            LinePen = new Pen(Application.Instance.Themes.SelectedTheme.AccentColor);
            Utils.ProcessPen(LinePen, LineStyle);
        }

        /// <summary>
        /// Can be called again after a language change, because the untranslated label is kept.
        /// </summary>
        public void Localize()
        {
            Label = loc._(label);
        }

        /// <summary>
        /// The getter builds a new list on each read from the current property values. It does not
        /// cache the list, so later changes to the properties show up on the next read.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                var items = new List<SettingItem>();

                // Every setting below joins this group, titled with the localized VisualName and
                // ordered by SortIndex. The group also records the key of this item's on/off
                // switch.
                var mainSeparatorGroup = new SettingItemSeparatorGroup(loc._(VisualName), SortIndex) { ItemsEnabilitySettingName = Meta.IsActiveSettingName + id };
                // Every other setting depends on this switch. Its key is the IsActive setting name
                // followed by id, and the setter reads the same key.
                items.Add(new SettingItemBooleanSwitcher(Meta.IsActiveSettingName + id, IsActive)
                {
                    Text = loc._(Custom.IsShownChartLabel + VisualName.ToLower()),
                    SeparatorGroup = mainSeparatorGroup
                });

                // Shared relation that enables a dependent setting only while the IsActive switch
                // for this id is true.
                var dependedLabelRelation = new SettingItemRelationEnability(Meta.IsActiveSettingName + id, [true]);

                var lineOptions = new LineOptions
                {
                    Color = LinePen.Color,
                    LineStyle = LineStyle,
                    Width = LineWidth,
                    WithCheckBox = false
                };
                items.Add(new SettingItemLineOptions(Meta.LabelLineOptions + id, lineOptions)
                {
                    SeparatorGroup = mainSeparatorGroup,
                    Text = loc._(Meta.LabelLineOptionsName),
                    Relation = dependedLabelRelation
                });

                // Each choice stores the enum as an int, and the setter casts it back to
                // LabelDataFormat.
                var labelDataFormats = new List<SelectItem>
                {
                    new(loc._(Meta.LabelDataFormatNoneText), (int)LabelDataFormat.None),
                    new(loc._(Meta.LabelDataFormatLabelText), (int)LabelDataFormat.Label),
                    new(loc._(Meta.LabelDataFormatValueText), (int)LabelDataFormat.Value),
                    new(loc._(Meta.LabelDataFormatCustomLabelText), (int)LabelDataFormat.CustomLabel),
                    new(loc._(Meta.LabelDataFormatLabelAndValueText), (int)LabelDataFormat.LabelAndValue),
                    new(loc._(Meta.LabelDataFormatCustomLabelAndValueText), (int)LabelDataFormat.CustomLabelAndValue),
                };
                // GetItemByValue preselects the entry that matches the current LabelDataFormat.
                items.Add(new SettingItemSelectorLocalized(Meta.LabelUseCustomLabelSettingName + id, labelDataFormats.GetItemByValue((int)LabelDataFormat), labelDataFormats)
                    { Text = loc._(Meta.LabelDataFormatText), SeparatorGroup = mainSeparatorGroup, Relation = dependedLabelRelation});
                // The custom label text box depends on two parents: the on/off switch and the
                // format selector.
                items.Add(new SettingItemString(Meta.LabelCustomLabelSettingName + id, CustomLabel)
                {
                    Text = loc._(Meta.CustomLabelText),
                    SeparatorGroup = mainSeparatorGroup,
                    Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
                        {
                            { Meta.IsActiveSettingName + id , [] },
                            { Meta.LabelUseCustomLabelSettingName + id , [] }
                        },
                        (a) =>
                        {
                            // Enabled is assigned once per parent rather than combined, so the
                            // value written for the last parent visited is the one that stands.
                            foreach (var pair in a.RelationValuesByParentItem)
                            {
                                if (pair.Key.Name == Meta.IsActiveSettingName + id)
                                    a.DependentItem.Enabled = (bool)pair.Key.Value ;
                                else if (pair.Key.Name == Meta.LabelUseCustomLabelSettingName + id)
                                {
                                    // The custom text is relevant only for formats that include a
                                    // custom label. Choosing None, Label, Value or LabelAndValue
                                    // disables the box.
                                    LabelDataFormat labelUseCustomLabel = (LabelDataFormat)((SelectItem)pair.Key.Value).Value;
                                    a.DependentItem.Enabled = labelUseCustomLabel == LabelDataFormat.CustomLabel ||
                                        labelUseCustomLabel == LabelDataFormat.CustomLabelAndValue ||
                                        labelUseCustomLabel == LabelDataFormat.LabelAndCustomLabel ||
                                        labelUseCustomLabel == LabelDataFormat.LabelAndCustomLabelAndValue;
                                }
                            }
                            // The callback always returns true. Its effect comes entirely from the
                            // Enabled flag it sets.
                            return true;
                        })
                });
                items.Add(new SettingItemFont(Meta.FontSettingName + id, LabelFont)
                {
                    SeparatorGroup = mainSeparatorGroup,
                    Text = loc._(Meta.FontSettingNameText),
                    Relation = dependedLabelRelation
                });
                // Pairs font color with back color. The setter reads Color1 as the font color and
                // Color2 as the back color, in that order.
                items.Add(new SettingItemPairColor(Meta.PairColorSettingName + id, new PairColor(LabelFontColor, LabelBackColor, loc._(Meta.FontColorText), loc._(Meta.BackColorText)))
                {
                    SeparatorGroup = mainSeparatorGroup,
                    Text = loc._(Meta.LabelColorsSettingNameText),
                    Relation = dependedLabelRelation
                });
                // The 0..100 limits here mirror the check in the LabelOffset setter.
                items.Add(new SettingItemInteger(Meta.OffsetSettingName + id, LabelOffset)
                {
                    SeparatorGroup = mainSeparatorGroup,
                    Text = loc._(Meta.LabelOffsetText),
                    Minimum = 0,
                    Maximum = 100,
                    Increment = 1,
                    Relation = dependedLabelRelation
                });

                // Horizontal placement. The only choices offered are Near and Far.
                var hAlignments = new List<SelectItem>
                {
                    new(loc._(Meta.NativeAlignment_Near), NativeAlignment.Near),
                    new(loc._(Meta.NativeAlignment_Far), NativeAlignment.Far),
                };
                items.Add(new SettingItemSelectorLocalized(Meta.AlignmentSettingName + id, hAlignments.GetItemByValue(LabelAlignment), hAlignments)
                {
                    SeparatorGroup = mainSeparatorGroup,
                    Text = loc._(Meta.LabelAlignmentText),
                    Relation = dependedLabelRelation
                });

                var vAlignments = new List<SelectItem>
                {
                    new(loc._(Meta.LabelVerticalPosition_Above), LabelVerticalPosition.Above),
                    new(loc._(Meta.LabelVerticalPosition_Middle), LabelVerticalPosition.Middle),
                    new(loc._(Meta.LabelVerticalPosition_Below), LabelVerticalPosition.Below),
                };
                items.Add(new SettingItemSelectorLocalized(Meta.VAlignmentSettingName + id, vAlignments.GetItemByValue(LabelPosition), vAlignments)
                {
                    Text = loc._(Meta.LabelAlignmentPositionText),
                    SeparatorGroup = mainSeparatorGroup,
                    Relation = dependedLabelRelation
                });


                items.Add(new SettingItemBoolean(Meta.MarkerVisibilitySettingName + id, IsMarkerVisible)
                {
                    Text = loc._(Meta.MarkerVisibilityText),
                    SeparatorGroup = mainSeparatorGroup,
                    Relation = dependedLabelRelation
                });
                // Marker colors are hidden rather than disabled. They stay visible only while both
                // the IsActive switch and the marker visibility switch are true.
                items.Add(new SettingItemPairColor(Meta.MarkerColorsSettingName + id, new PairColor(MarkerFontColor, MarkerBackColor, loc._(Meta.FontColorText), loc._(Meta.BackColorText)))
                {
                    SeparatorGroup = mainSeparatorGroup,
                    Text = loc._(Meta.MarkerColorsSettingNameText),
                    Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
                        {
                            { Meta.IsActiveSettingName + id , [] },
                            { Meta.MarkerVisibilitySettingName + id , [] }
                        },
                        (a) =>
                        {
                            // Starts at true and is ANDed with each boolean parent, so a single
                            // false parent hides the colors.
                            bool result = true;
                            foreach (KeyValuePair<SettingItem, IEnumerable<object>> pair in a.RelationValuesByParentItem)
                            {
                                if (pair.Key.Name == Meta.IsActiveSettingName + id)
                                    result &= (bool)pair.Key.Value;
                                else if (pair.Key.Name == Meta.MarkerVisibilitySettingName + id)
                                    result &= (bool)pair.Key.Value;
                            }
                            a.DependentItem.Visible = result;
                            return true;
                        })
                });

                return items;
            }
            // Applies only the keys present in the incoming list. A missing key leaves that
            // property unchanged, so a partial list is a valid input.
            set
            {
                var settings = new SettingsHolder(value);

                if (settings.TryGetValue(Meta.IsActiveSettingName + id, out var item))
                {
                    IsActive = item.GetValue<bool>();
                }

                if (settings.TryGetValue(Meta.LabelLineOptions + id, out item))
                {
                    // A direct cast, so a value of another type under this key throws an exception
                    // instead of being skipped. The same applies to the casts of the selector
                    // values below.
                    var lineOptions = (LineOptions)item.Value;
                    LineStyle = lineOptions.LineStyle;
                    LineWidth = lineOptions.Width;
                    // Builds a new pen from the stored color, width and style. LineStyle and
                    // LineWidth are kept separately so the getter can report them.
                    LinePen = Utils.ProcessPen(lineOptions.Color, lineOptions.Width, lineOptions.LineStyle);
                }

                if (settings.TryGetValue(Meta.LabelUseCustomLabelSettingName + id, out item))
                {
                    LabelDataFormat = (LabelDataFormat)((SelectItem)item.Value).Value;
                }


                if (settings.TryGetValue(Meta.VAlignmentSettingName + id, out item))
                {
                    LabelPosition = (LabelVerticalPosition)((SelectItem)item.Value).Value;
                }

                if (settings.TryGetValue(Meta.LabelCustomLabelSettingName + id, out item))
                {
                    // A null value gives a null CustomLabel instead of an exception.
                    CustomLabel = item.Value?.ToString();
                }

                if (settings.TryGetValue(Meta.FontSettingName + id, out item))
                {
                    LabelFont = item.GetValue<Font>();
                }

                if (settings.TryGetValue(Meta.PairColorSettingName + id, out item))
                {
                    var pairColor = item.GetValue<PairColor>();
                    LabelFontColor = pairColor.Color1;
                    LabelBackColor = pairColor.Color2;
                }

                if (settings.TryGetValue(Meta.OffsetSettingName + id, out item))
                {
                    // Goes through the LabelOffset property, so a value outside 0..100 is ignored.
                    LabelOffset = (int)item.Value;
                }

                if (settings.TryGetValue(Meta.AlignmentSettingName + id, out item))
                {
                    // Unlike the other selectors, this one is checked with a type pattern, so a
                    // value of another type leaves LabelAlignment unchanged.
                    if (item.Value is SelectItem selectItem1)
                    {
                        LabelAlignment = (NativeAlignment)selectItem1.Value;
                    }
                }

                if (settings.TryGetValue(Meta.MarkerVisibilitySettingName + id, out item))
                {
                    IsMarkerVisible = item.GetValue<bool>();
                }

                if (settings.TryGetValue(Meta.MarkerColorsSettingName + id, out item))
                {
                    // Assigning through the color properties also rebuilds MarkerFontBrush and
                    // MarkerBackBrush.
                    var pairColor = item.GetValue<PairColor>();
                    MarkerFontColor = pairColor.Color1;
                    MarkerBackColor = pairColor.Color2;
                }
            }
        }
    }
}
