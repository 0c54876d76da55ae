/*
 * Holds the options of one STD line computed from VWAP history items, and turns them into drawing
 * objects and settings items. The constructor stores the default coefficient and label, then
 * ResetParameters puts the options back to defaults and SetTheme builds pens, brushes and a font
 * from the selected theme's buy color. GetSettings exports the current state as setting items
 * named by a prefix plus Id, and Update reads edited items back by the same names, changing state
 * and raising the caller's recalculate and redraw flags. CalculateCurrentValue gives the line's
 * offset for one history item, and Dispose releases the GDI+ objects.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder
{
    partial class STD : IDisposable
    {
        /// <summary>
        /// Coefficient given to the constructor; ResetParameters copies it back into Value.
        /// </summary>
        private readonly double defaultValue;
        /// <summary>
        /// Chooses how CalculateCurrentValue reads Value: as a multiplier of the item's
        /// STDCoefficient or as a percentage of the item's value.
        /// </summary>
        private STDValueType valueType;
        /// <summary>
        /// Built once from Id, for example Id 2 gives "STD2", and used by Label whenever userLabel
        /// is null or empty.
        /// </summary>
        private readonly string defaultLabel;
        /// <summary>
        /// Label text entered in the settings; only Update writes it.
        /// </summary>
        private string userLabel;
        internal Color labelColor;
        private STDForwardExtensionsType forwardExtensionsType;
        private Color areaColor;
        private LineOptions lineStyle;
        private LineOptions forwardExtensionsLineStyle;
        private Color forwardExtensionsAreaColor;

        /// <summary>
        /// Id is appended to every settings prefix, so several instances with different Ids keep
        /// separate setting names in one list.
        /// </summary>
        internal int Id { get; private set; }
        internal bool Show { get; private set; }
        /// <summary>
        /// Current coefficient; it reaches the user only through the coefficient setting item and
        /// is changed only by Update and ResetParameters.
        /// </summary>
        private double Value { get; set; }
        internal bool ShowPriceMarker { get; private set; }
        internal bool ShowForwardExtensions { get; private set; }
        internal int ForwardExtensions { get; private set;  }
        internal bool ShowLabel { get; private set; }
        /// <summary>
        /// Falls back to defaultLabel when the user text is null or empty, so a cleared label field
        /// shows e.g. "STD2" again.
        /// </summary>
        internal string Label => (!string.IsNullOrEmpty(userLabel)) ? userLabel : defaultLabel;

        internal Color LabelColor 
        {
            get => labelColor;
            // Setting the color rebuilds LabelBrush, so the brush always matches LabelColor.
            set
            {
                labelColor = value;
                LabelBrush = new SolidBrush(labelColor);
            }
        }

        internal Font LabelFont { get; private set; }
        internal SolidBrush LabelBrush { get; private set; }
        internal STDForwardExtensionsType ForwardExtensionsType 
        { 
            get => forwardExtensionsType;
            // Keeps ShowForwardExtensions in step with the type: it is true for Line, Area and
            // LineAndArea and false only for None.
            set 
            {
                forwardExtensionsType = value;
                ShowForwardExtensions = forwardExtensionsType != STDForwardExtensionsType.None;
            }
        }
        internal bool FillArea { get; private set; }
        /// <summary>
        /// Each assignment builds a new AreaBrush from the color, so the brush and the color cannot
        /// drift apart.
        /// </summary>
        private Color AreaColor { get => areaColor; set { areaColor = value; AreaBrush = new SolidBrush(value); } }
        internal SolidBrush AreaBrush { get; private set; }
        internal LineOptions LineStyle 
        { 
            get => lineStyle;
            // Rebuilds both LinePen, from the options' color, width and line style, and LineBrush,
            // from the color alone, whenever the options change.
            private set
            {
                lineStyle = value;
                LinePen = value.Color.ProcessPen(width: value.Width, lineStyle: value.LineStyle);
                LineBrush = new SolidBrush(lineStyle.Color);
            }
        }

        internal Pen LinePen { get; private set; }
        internal SolidBrush LineBrush { get; private set; }
        internal LineOptions ForwardExtensionsLineStyle
        {
            get => forwardExtensionsLineStyle;
            // Only ForwardExtensionsPen is derived here; the forward extension area has its own
            // color and brush.
            private set
            {
                forwardExtensionsLineStyle = value;
                ForwardExtensionsPen = value.Color.ProcessPen(width: value.Width, lineStyle: value.LineStyle);
            }
        }

        internal Pen ForwardExtensionsPen { get; private set; }
        private Color ForwardExtensionsAreaColor
        {
            get => forwardExtensionsAreaColor;
            // Rebuilds ForwardExtensionsAreaBrush from the new color on every assignment.
            set
            {
                forwardExtensionsAreaColor = value;
                ForwardExtensionsAreaBrush = new SolidBrush(value);
            }
        }
        internal SolidBrush ForwardExtensionsAreaBrush { get; private set; }
        public bool EnabledAlert { get; private set; }
        public string AlertSoundPath { get; private set; }

        /// <summary>
        /// ResetParameters must run here because the pens, brushes and font exist only after
        /// SetTheme, which it calls last.
        /// </summary>
        public STD(int id, double value)
        {
            this.Id = id;
            this.defaultValue = value;
            this.defaultLabel = "STD" + this.Id;
            this.ResetParameters();
        }

        /// <summary>
        /// Restores the defaults for visibility, coefficient, label, price marker, fill, forward
        /// extensions, value type and alert, then rebuilds colors from the current theme.
        /// </summary>
        internal void ResetParameters()
        {
            Show = false;
            // The coefficient returns to the value passed to the constructor, not to a fixed
            // constant.
            Value = defaultValue;
            ShowLabel = false;
            ShowPriceMarker = false;
            FillArea = false;
            // One is the lowest length the forward extension settings item allows (range 1 to 10).
            ForwardExtensions = 1;
            // Assigned through the property so ShowForwardExtensions is reset to false as well.
            ForwardExtensionsType = STDForwardExtensionsType.None;
            valueType = STDValueType.STD;
            EnabledAlert = false;
            // Default alert sound: the sounds folder joined with the file name of the default
            // alert entry.
            AlertSoundPath = Path.Combine(FilesHelper.SoundsFolder, BusinessLayer.Utils.Sounds.Sound.Defaults[BusinessLayer.Utils.Sounds.Sound.DefaultAlert]);
            SetTheme();
        }

        /// <summary>
        /// Every color here comes from the selected theme's buy color, so calling this after a
        /// theme change recolors the line, areas and label together.
        /// </summary>
        internal void SetTheme()
        {
            var theme = Application.Instance.Themes.SelectedTheme;
            var color = theme.BuyColor;

            LineStyle = new LineOptions
            {
                WithCheckBox = false,
                Enabled = true,
                LineStyle = BusinessLayer.LineStyle.Solid,
                Width = 1,
                Color = color
            };

            // Same color with alpha 100 out of 255, so the filled area is semi-transparent and the
            // line stays opaque.
            AreaColor = Color.FromArgb(100, color);

            ForwardExtensionsLineStyle = new LineOptions
            {
                WithCheckBox = false,
                Enabled = true,
                LineStyle = BusinessLayer.LineStyle.Solid,
                Width = 1,
                Color = color
            };

            ForwardExtensionsAreaColor = Color.FromArgb(100, color);
            // Monospace 10 point regular; Update may later replace it with the font chosen in the
            // settings.
            LabelFont = new Font(FontFamily.GenericMonospace, 10, FontStyle.Regular, GraphicsUnit.Point);
            LabelColor = color;
        }

        /// <summary>
        /// In STD mode the result is Value times the item's STDCoefficient, e.g. 2 × 1.5 = 3. In
        /// Percentage mode it is that percent of the item's value instead, e.g. 200 / 100 × 2 = 4.
        /// </summary>
        internal double CalculateCurrentValue(BusinessLayer.Abstractions.IVwapHistoryItem item)
        {
            double stdValue = Value * item.STDCoefficient;

            if (valueType is STDValueType.Percentage)
                stdValue = item.Value / 100 * Value;

            return stdValue;
        }

        /// <summary>
        /// Builds the settings list in display order. Each item's name is a prefix plus Id, and
        /// Update looks items up by exactly these names. The enable switch controls the visibility
        /// of all other items.
        /// </summary>
        internal List<SettingItem> GetSettings(bool enableAlert = true)
        {
            var content = new List<SettingItem>();

            // Items carrying this relation are shown only while the enable switch for this Id is
            // true.
            var visibilityRelation = new SettingItemRelationVisibility(this.PrefixEnabled + this.Id, true);

            content.Add(
                        new SettingItemBooleanSwitcher(this.PrefixEnabled + this.Id, Show)
                        {
                            Text = loc._(@"STD " + this.Id, null, this.LocalizationContext),
                            ValueChangingBehavior = SettingItemValueChangingBehavior.Simple
                        });

            // Each choice carries the enum value as an int; Update casts the selected int back to
            // STDValueType.
            var selectors = new List<SelectItem>
            {
                new SelectItem(EnumExtensions.GetDescription(STDValueType.STD), (int)STDValueType.STD),
                new SelectItem(EnumExtensions.GetDescription(STDValueType.Percentage), (int)STDValueType.Percentage),
            };

            content.Add(new SettingItemSelectorLocalized(this.PrefixValueType + this.Id, new SelectItem(EnumExtensions.GetDescription(this.valueType), (int)this.valueType), selectors)
            {
                Text = loc._("Data", null, this.LocalizationContext),
                ValueChangingBehavior = SettingItemValueChangingBehavior.Simple,
                Relation = visibilityRelation
            });

            // The coefficient must be at least 0.001 and is edited in 0.001 steps with three
            // decimals.
            content.Add(
                        new SettingItemDouble(this.PrefixCoefficient + this.Id, this.Value)
                        {
                            Text = loc._(@"Coefficient", null, this.LocalizationContext),
                            Minimum = 0.001,
                            Increment = 0.001,
                        DecimalPlaces = 3,
                            Relation = visibilityRelation,
                            ValueChangingBehavior = SettingItemValueChangingBehavior.Simple
                        });

            content.Add(
                        new SettingItemLineOptions(this.PrefixLineStyle + this.Id, this.LineStyle)
                            {
                                Text = loc._("Line style", null, this.LocalizationContext),
                                Relation = visibilityRelation,
                            });

            // The checkbox of this color item carries FillArea; Update reads it back from Checked.
            content.Add(
                        new SettingItemColor(this.PrefixAreaColor + this.Id, this.AreaColor)
                        {
                            Text = loc._(@"Area color", null, this.LocalizationContext),
                            WithCheckBox = true,
                            Checked = this.FillArea,
                            Relation = visibilityRelation
                        });

            content.Add(
                        new SettingItemBoolean(this.PrefixShowPriceMarker + this.Id, this.ShowPriceMarker)
                        {
                            Text = loc._(@"Price marker", null, this.LocalizationContext),
                            Relation = visibilityRelation
                        });

            content.Add(
                        new SettingItemBoolean(this.PrefixShowLabel + this.Id, this.ShowLabel)
                        {
                            Text = loc._(@"Label", null, this.LocalizationContext),
                            Relation = visibilityRelation
                        });

            // Label text, font and color appear only when both the enable switch and the label
            // checkbox hold true, as the And condition requires.
            var relationParameters = new Dictionary<string, IEnumerable<object>>();
            relationParameters.Add(this.PrefixEnabled + this.Id, new object[] { true });
            relationParameters.Add(this.PrefixShowLabel + this.Id, new object[] { true });

            var labelRelation = new SettingItemRelationVisibility(relationParameters)
            {
                MultipleRelationCondition = MultipleRelationCondition.And
            };

            content.Add(
                        new SettingItemString(this.PrefixLabelContent + this.Id, this.userLabel)
                        {
                            Text = loc._(@"Label", null, this.LocalizationContext),
                            Relation = labelRelation
                        });

            content.Add(
                        new SettingItemFont(this.PrefixLabelFont + this.Id, this.LabelFont)
                        {
                            Text = loc._(@"Label font", null, this.LocalizationContext),
                            Relation = labelRelation
                        });

            content.Add(
                        new SettingItemColor(this.PrefixLabelColor + this.Id, this.LabelColor)
                        {
                            Text = loc._(@"Label color", null, this.LocalizationContext),
                            Relation = labelRelation
                        });

            // Choice values are the STDForwardExtensionsType ints, so Update can cast the selected
            // value straight back to the enum.
            var forwardExtensionsSelectors = new List<SelectItem>
            {
                new SelectItem(EnumExtensions.GetDescription(STDForwardExtensionsType.None), (int)STDForwardExtensionsType.None),
                new SelectItem(EnumExtensions.GetDescription(STDForwardExtensionsType.Line), (int)STDForwardExtensionsType.Line),
                new SelectItem(EnumExtensions.GetDescription(STDForwardExtensionsType.Area), (int)STDForwardExtensionsType.Area),
                new SelectItem(EnumExtensions.GetDescription(STDForwardExtensionsType.LineAndArea), (int)STDForwardExtensionsType.LineAndArea),
            };

            content.Add(
                        new SettingItemSelectorLocalized(this.PrefixForwardExtensionsType + this.Id, new SelectItem(EnumExtensions.GetDescription(this.ForwardExtensionsType), (int)this.ForwardExtensionsType), forwardExtensionsSelectors)
                        {
                            Text = loc._(@"Forward extension line", null, this.LocalizationContext),
                            ValueChangingBehavior = SettingItemValueChangingBehavior.Simple,
                            Relation = visibilityRelation
                        });

            // Length and line style appear only while enabled and while the type is Line, Area or
            // LineAndArea; choosing None hides them.
            var forwardExtensionRelation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>
            {
                [this.PrefixEnabled + this.Id] = new object[] { true },
                [this.PrefixForwardExtensionsType + this.Id] = new object[]
                {
                    forwardExtensionsSelectors.GetItemByValue((int)STDForwardExtensionsType.Line),
                    forwardExtensionsSelectors.GetItemByValue((int)STDForwardExtensionsType.Area),
                    forwardExtensionsSelectors.GetItemByValue((int)STDForwardExtensionsType.LineAndArea)
                }
            })
            {
                MultipleRelationCondition = MultipleRelationCondition.And
            };

            content.Add(
                        new SettingItemInteger(this.PrefixForwardExtensions + this.Id, this.ForwardExtensions)
                        {
                            Text = loc._(@"Length", null, this.LocalizationContext),
                            Minimum = 1,
                            Increment = 1,
                            Maximum = 10,
                            Relation = forwardExtensionRelation,
                            ValueChangingBehavior = SettingItemValueChangingBehavior.Simple
                        });

            content.Add(
                        new SettingItemLineOptions(this.PrefixForwardExtensionsLineStyle + this.Id, this.ForwardExtensionsLineStyle)
                        {
                            Text = loc._(@"Forward extension line style", null, this.LocalizationContext),
                            Relation = forwardExtensionRelation
                        });

            // The area color is offered only for Area and LineAndArea, since the Line type draws
            // no extension area.
            content.Add(
                        new SettingItemColor(this.PrefixForwardExtensionsAreaColor + this.Id, this.ForwardExtensionsAreaColor)
                        {
                            Text = loc._(@"Forward extension area color", null, this.LocalizationContext),
                            Relation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>
                            {
                                [this.PrefixEnabled + this.Id] = new object[] { true },
                                [this.PrefixForwardExtensionsType + this.Id] = new object[]
                                {
                                    forwardExtensionsSelectors.GetItemByValue((int)STDForwardExtensionsType.Area),
                                    forwardExtensionsSelectors.GetItemByValue((int)STDForwardExtensionsType.LineAndArea)
                                }
                            })
                            {
                                MultipleRelationCondition = MultipleRelationCondition.And
                            }
                        });

            // With enableAlert false no alert item is produced; Update must then get the same flag
            // so it also skips the alert name.
            if (enableAlert)
            {
                content.Add(
                        new SettingItemFile(this.PrefixAlertPath + this.Id, AlertSoundPath, FilesHelper.DEFAULT_SOUND_EXTENSION_FILTER)
                        {
                            Text = loc._(@"Sound alert", null, this.LocalizationContext),
                            WithCheckBox = true,
                            Checked = this.EnabledAlert,
                            DefaultFolder = FilesHelper.SoundsFolder,
                            Relation = visibilityRelation
                        });
            }

            return content;
        }

        /// <summary>
        /// Applies the items that are present and leaves state untouched for missing names. Flags
        /// are only set here, never cleared, so values the caller passes in stay set. Whole-history
        /// recalculation is requested only for programmatic changes.
        /// </summary>
        internal void Update(IList<SettingItem> settings, ref bool recalculateWholeHistory, ref bool recalculate, ref bool redraw, bool enableAlert = true)
        {
            // SettingsHolder gives name-based lookup over the list, so the order of items does not
            // matter.
            var dict = new SettingsHolder(settings);

            if (dict.TryGetValue(this.PrefixEnabled + this.Id, out var item))
            {
                var newValue = (bool)item.Value;

                // Compared with the current value so re-sending an unchanged switch raises no
                // flags.
                if (newValue != this.Show)
                {
                    this.Show = newValue;
                    // Any visibility change redraws, but a full history recalculation is requested
                    // only when the change is programmatic.
                    recalculateWholeHistory |= (item.ValueChangingReason == SettingItemValueChangingReason.Programmatically);
                    redraw = true;
                }
            }

            if (dict.TryGetValue(this.PrefixValueType + this.Id, out item))
            {
                // The item value must be a SelectItem, as produced by GetSettings; its int value
                // is cast back to the enum.
                var newValueType = (STDValueType)((SelectItem)item.Value).Value;

                if (newValueType != this.valueType)
                {
                    recalculateWholeHistory |= (item.ValueChangingReason == SettingItemValueChangingReason.Programmatically);
                    redraw = true;
                    this.valueType = newValueType;
                }
            }

            if (dict.TryGetValue(this.PrefixCoefficient + this.Id, out item))
            {
                var newValue = (double)item.Value;

                // Unlike the visibility switch, a coefficient change redraws only when it is
                // programmatic.
                if (newValue != this.Value)
                {
                    this.Value = newValue;
                    recalculateWholeHistory |= (item.ValueChangingReason == SettingItemValueChangingReason.Programmatically);
                    redraw |= (item.ValueChangingReason == SettingItemValueChangingReason.Programmatically);
                }
            }

            if (dict.TryGetValue(this.PrefixLineStyle + this.Id, out item))
            {
                // Assigning through the property rebuilds LinePen and LineBrush for the new
                // options.
                this.LineStyle = (LineOptions)item.Value;
                redraw = true;
            }

            if (dict.TryGetValue(this.PrefixAreaColor + this.Id, out item))
            {
                // The type check is needed to read Checked; an item under this name of any other
                // type is ignored entirely, so neither color nor fill changes.
                if (item is SettingItemColor typedItem)
                {
                    this.AreaColor = (Color)item.Value;
                    this.FillArea = typedItem.Checked;
                    redraw = true;
                }
            }

            if (dict.TryGetValue(this.PrefixShowPriceMarker + this.Id, out item))
            {
                this.ShowPriceMarker = (bool)item.Value;
                redraw = true;
            }

            if (dict.TryGetValue(this.PrefixShowLabel + this.Id, out item))
            {
                this.ShowLabel = (bool)item.Value;
                redraw = true;
            }

            // Storing null or an empty string here makes Label fall back to the default "STD" plus
            // Id text.
            if (dict.TryGetValue(this.PrefixLabelContent + this.Id, out item))
            {
                this.userLabel = (string)item.Value;
                redraw = true;
            }

            if (dict.TryGetValue(this.PrefixLabelFont + this.Id, out item))
            {
                this.LabelFont = (Font)item.Value;
                redraw = true;
            }

            if (dict.TryGetValue(this.PrefixLabelColor + this.Id, out item))
            {
                // The setter also rebuilds LabelBrush with the new color.
                this.LabelColor = (Color)item.Value;
                redraw = true;
            }

            if (dict.TryGetValue(this.PrefixForwardExtensionsType + this.Id, out item))
            {
                var newValue = (STDForwardExtensionsType)((SelectItem)item.Value).Value;

                if (newValue != this.ForwardExtensionsType)
                {
                    // The whole history is recalculated only when switching to or from None and
                    // the change is programmatic. For example, Line to Area raises no
                    // recalculation, while None to Line does.
                    recalculateWholeHistory |= ((this.ForwardExtensionsType is STDForwardExtensionsType.None || newValue is STDForwardExtensionsType.None) && item.ValueChangingReason is SettingItemValueChangingReason.Programmatically);
                    redraw |= item.ValueChangingReason is SettingItemValueChangingReason.Programmatically;
                    // Assigned through the property so ShowForwardExtensions follows the new type.
                    this.ForwardExtensionsType = newValue;
                }
            }

            if (dict.TryGetValue(this.PrefixForwardExtensions + this.Id, out item))
            {
                // The settings item limits this to 1..10; here it is taken as given.
                var newValue = (int)item.Value;

                if (newValue != this.ForwardExtensions)
                {
                    this.ForwardExtensions = newValue;
                    recalculateWholeHistory |= (item.ValueChangingReason == SettingItemValueChangingReason.Programmatically);
                    redraw |= (item.ValueChangingReason == SettingItemValueChangingReason.Programmatically);
                }
            }

            if (dict.TryGetValue(this.PrefixForwardExtensionsLineStyle + this.Id, out item))
            {
                // The property setter rebuilds ForwardExtensionsPen; redraw is requested only for
                // programmatic changes.
                this.ForwardExtensionsLineStyle = (LineOptions)item.Value;
                redraw |= item.ValueChangingReason == SettingItemValueChangingReason.Programmatically;
            }

            if (dict.TryGetValue(this.PrefixForwardExtensionsAreaColor + this.Id, out item))
            {
                // The setter builds a new ForwardExtensionsAreaBrush from this color.
                this.ForwardExtensionsAreaColor = (Color)item.Value;
                redraw |= item.ValueChangingReason == SettingItemValueChangingReason.Programmatically;
            }

            if (enableAlert)
            {
                if (dict.TryGetValue(this.PrefixAlertPath + this.Id, out item))
                {
                    // Only a SettingItemFile has Checked, which carries the alert on/off state
                    // next to the chosen sound path.
                    if (item is SettingItemFile typedItem)
                    {
                        this.EnabledAlert = typedItem.Checked;
                        this.AlertSoundPath = (string)item.Value;
                    }
                }
            }
        }

        /// <summary>
        /// Releases LinePen, LineBrush, AreaBrush, ForwardExtensionsAreaBrush, LabelBrush and
        /// LabelFont; null checks cover members that were never assigned.
        /// </summary>
        public void Dispose()
        {
            this.LinePen?.Dispose();
            this.LineBrush?.Dispose();
            this.AreaBrush?.Dispose();
            this.ForwardExtensionsAreaBrush?.Dispose();
            this.LabelBrush?.Dispose();
            this.LabelFont?.Dispose();
        }
    }
}
