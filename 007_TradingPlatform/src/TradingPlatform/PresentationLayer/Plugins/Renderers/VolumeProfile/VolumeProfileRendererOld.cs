/*
 * Nested helper types of VolumeProfileRendererOld. Range pairs a bottom and a top price index, and
 * PriceVolumeInfo pairs a price with its volume analysis item. POCSettingItem holds the POC line
 * settings. Its constructor sets defaults and builds the pen, and GetView turns the current values
 * into setting items. SetValues reads edited items back under the same nameof keys, and Dispose
 * releases the pen.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
/// <summary>
/// VolumeProfileRenderer indicator settings class.
/// </summary>
public partial class VolumeProfileRendererOld
{
    /// <summary>
    /// Represents readable structure.
    /// </summary>
    internal struct Range
    {
        public int BottomPriceIndex { get; private set; }
        public int TopPriceIndex { get; private set; }
        /// <summary>
        /// Creates new <see cref="Range"/> value.
        /// </summary>
        public Range(int bottomPriceIndex, int topPriceIndex)
        {
            // Assigning default first makes every backing field definitely assigned, so the
            // auto-property setters below may run inside the struct constructor.
            this = default;

            BottomPriceIndex = bottomPriceIndex;
            TopPriceIndex = topPriceIndex;
        }
    }

    internal class PriceVolumeInfo
    {
        public double Price { get; }
        public VolumeAnalysisItem Item { get; }

        public PriceVolumeInfo(double price, VolumeAnalysisItem item)
        {
            this.Price = price;
            this.Item = item;
        }
    }

    /// <summary>
    /// Owns PocPen, so it must be disposed to release the pen.
    /// </summary>
    internal class POCSettingItem : IDisposable
    {
        public bool Enabled { get; set; }
        public VolumeAnalysisField Field { get; set; }
        public bool ExtendPOCUntilIntersection { get; private set; }
        public int NumberOfLastBars { get; private set; }
        public bool UseFiltrationByValue { get; private set; }
        public double FilterPOCValue { get; private set; }
        public Pen PocPen { get; private set; }

        /// <summary>
        /// The first set creates PocPen. Later sets change that same pen's color, width and dash
        /// style in place, so code holding the PocPen reference sees the new look.
        /// </summary>
        private LineOptions PocLineOptions
        {
            get => pocLineOptions;
            set
            {
                pocLineOptions = value;

                if (PocPen == null)
                {
                    // LineStyle is cast straight to DashStyle, so the numeric values of the two
                    // enums must line up.
                    PocPen = new Pen(pocLineOptions.Color, (float)pocLineOptions.Width)
                    {
                        DashStyle = (DashStyle)pocLineOptions.LineStyle
                    };
                    return;
                }

                PocPen.Color = pocLineOptions.Color;
                PocPen.Width = (float)pocLineOptions.Width;
                PocPen.DashStyle = (DashStyle)pocLineOptions.LineStyle;
            }
        }
        private LineOptions pocLineOptions;


        public POCSettingItem()
        {
            ExtendPOCUntilIntersection = false;
            NumberOfLastBars = 3;
            UseFiltrationByValue = false;
            FilterPOCValue = 100d;

            // Going through the property rather than the field is what creates PocPen. Filtering
            // and extension start off, with 3 bars and a threshold of 100.
            PocLineOptions = new LineOptions()
            {
                Color = Color.White,
                Width = 1,
                LineStyle = LineStyle.Solid,
                WithCheckBox = false
            };
        }

        /// <summary>
        /// Every item is keyed by nameof of its property, which is the key SetValues looks up. Each
        /// item also receives the caller's relation and separator group.
        /// </summary>
        public IList<SettingItem> GetView(SettingItemRelation relation, SettingItemSeparatorGroup separatorGroup)
        {
            List<SettingItem> settings = new List<SettingItem>();

            settings.Add(new SettingItemBooleanSwitcher(nameof(ExtendPOCUntilIntersection), ExtendPOCUntilIntersection)
            {
                Text = loc._("Extend POC until intersection with POC"),
                Relation = relation,
                SeparatorGroup = separatorGroup,
                ValueChangingBehavior = SettingItemValueChangingBehavior.WithRedrawing,
            });

            // Adds to the incoming relation a visibility rule on ExtendPOCUntilIntersection being
            // true. The bar count, filter and line items use it, so their visibility depends on
            // that switch.
            var thenRelation = new SettingItemMultipleRelation(
                                        relation,
                                        new SettingItemRelationVisibility(
                                        nameof(ExtendPOCUntilIntersection),
                                        true)
                                        );

            settings.Add(new SettingItemInteger(nameof(NumberOfLastBars), NumberOfLastBars)
            {
                Text = loc._("Number of last bars"),
                Minimum = 1,
                Maximum = 1000,
                Increment = 1,
                Relation = thenRelation,
                SeparatorGroup = separatorGroup,
                ValueChangingBehavior = SettingItemValueChangingBehavior.WithRedrawing,
            });

            // The toggler's Enabled state carries UseFiltrationByValue, and SetValues reads it
            // back from setting.Enabled.
            settings.Add(new SettingItemDouble(nameof(FilterPOCValue), FilterPOCValue)
            {
                Text = loc._("Filter POC value more than"),
                UseEnabilityToggler = true,
                Enabled = UseFiltrationByValue,
                Relation = thenRelation,
                SeparatorGroup = separatorGroup,
                ValueChangingBehavior = SettingItemValueChangingBehavior.WithRedrawing,
            });

            settings.Add(new SettingItemLineOptions(nameof(PocLineOptions), PocLineOptions)
            {
                Text = loc._("POC line settings"),
                Relation = thenRelation,
                SeparatorGroup = separatorGroup
            });


            return settings;
        }

        /// <summary>
        /// A name that is missing leaves its value unchanged. redrawIndicator is only ever OR-ed to
        /// true, and only when a value actually changes and the reason is User. Example: the user
        /// moving NumberOfLastBars from 3 to 5 sets the flag, while the same change for another
        /// reason updates the value silently.
        /// </summary>
        public void SetValues(IList<SettingItem> settings, ref bool redrawIndicator)
        {
            var settingsHolder = new SettingsHolder(settings);

            if (settingsHolder.TryGetValue(nameof(ExtendPOCUntilIntersection), out var setting))
            {
                // The casts expect the value types GetView created; a value of another type throws
                // InvalidCastException.
                var val = (bool)setting.Value;

                if (ExtendPOCUntilIntersection != val)
                {
                    ExtendPOCUntilIntersection = val;

                    redrawIndicator |= setting.ValueChangingReason == SettingItemValueChangingReason.User;
                }
            }


            if (settingsHolder.TryGetValue(nameof(NumberOfLastBars), out setting))
            {
                var val = (int)setting.Value;

                if (NumberOfLastBars != val)
                {
                    NumberOfLastBars = val;

                    redrawIndicator |= setting.ValueChangingReason == SettingItemValueChangingReason.User;
                }
            }

            if (settingsHolder.TryGetValue(nameof(FilterPOCValue), out setting))
            {
                var value = (double)setting.Value;

                if (UseFiltrationByValue != setting.Enabled)
                {
                    UseFiltrationByValue = setting.Enabled;

                    redrawIndicator |= setting.ValueChangingReason == SettingItemValueChangingReason.User;
                }

                if (FilterPOCValue != value)
                {
                    FilterPOCValue = value;

                    redrawIndicator |= setting.ValueChangingReason == SettingItemValueChangingReason.User;
                }
            }

            // The setter updates the pen, but this branch leaves redrawIndicator untouched.
            if (settingsHolder.TryGetValue(nameof(PocLineOptions), out setting))
                if (setting is SettingItemLineOptions si && si != null)
                    PocLineOptions = (LineOptions)si.Value;
        }

        public void Dispose()
        {
            // Releases the pen built by the PocLineOptions setter.
            PocPen?.Dispose();
        }
    }
}
