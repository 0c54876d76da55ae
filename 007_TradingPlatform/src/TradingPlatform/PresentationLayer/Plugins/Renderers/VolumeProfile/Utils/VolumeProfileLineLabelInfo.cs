/*
 * Describes one labelled profile line: whether it is shown, its text, its colour with a matching
 * brush, and its font. It exposes these as five setting items keyed by the line name plus a
 * suffix. GetSettings emits the items and ApplySettings reads them back by the same keys, so both
 * must use matching suffixes. GetFont returns either the raw font or one sized from the scaling
 * values.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils
{
    public class VolumeProfileLineLabelInfo : IDisposable
    {
        bool enabled;
        readonly string name;
        /// <summary>
        /// Set only by ApplySettings; when null or empty, Text falls back to the line name.
        /// </summary>
        string customText;
        Color color;
        /// <summary>
        /// Rebuilt by the Color setter whenever the colour actually changes, so Brush keeps
        /// matching Color.
        /// </summary>
        Brush brush;
        readonly ScalableFont font;
        /// <summary>
        /// When false, GetFont ignores the scaling values and returns the raw font unchanged.
        /// </summary>
        bool autoScaleFont;
        public bool Enabled
        {
            get { return enabled; }
            private set { enabled = value; }
        }
        public string Text
        {
            get
            {
                if (!string.IsNullOrEmpty(customText))
                {
                    return customText;
                }
                return name;
            }
        }
        Color Color
        {
            get { return color; }
            set
            {
                // Comparing first avoids creating a new brush when the same colour is applied
                // again.
                if (color != value)
                {
                    color = value;
                    Brush = new SolidBrush(value);
                }
            }
        }
        public Brush Brush
        {
            get { return brush; }
            private set { brush = value; }
        }
        /// <summary>
        /// The label starts hidden with auto-scaling on; the given font becomes the raw font of a
        /// new ScalableFont, whose setter clears its size caches.
        /// </summary>
        public VolumeProfileLineLabelInfo(string name, Color color, Font font)
        {
            Enabled = false;
            this.name = name;
            Color = color;
            this.font = new ScalableFont();
            this.font.RawFont = font;
            autoScaleFont = true;
        }

        public IList<SettingItem> GetSettings(int sortIndex, SettingItemRelation mainRelation)
        {
            List<SettingItem> settings = new List<SettingItem>();
            // Every item after the first uses this relation, so each depends on the main relation
            // and on the enabled item (same key as below) being true.
            var visibleRelation = new SettingItemMultipleRelation(mainRelation,
                    new SettingItemRelationVisibility(name + g.qf.냎남(), true));
            // Only this item keeps the plain main relation, because it is the switch the other
            // four depend on.
            settings.Add(new SettingItemBoolean(name + g.qf.냎남(), Enabled, sortIndex++)
            {
                Text = loc._(g.qf.냎낺() + name + g.qf.냎낚(), null, g.qf.냎냸()),
                SortIndex = sortIndex++,
                Relation = mainRelation
            });
            // The initial value is Text, so with no custom text the box shows the name; applying
            // it unchanged stores the name as custom text, which Text returns the same way.
            settings.Add(new SettingItemString(name + g.qf.냎낸(), Text, 0)
            {
                Text = loc._(g.qf.냔(), null, g.qf.냎냸()),
                SortIndex = sortIndex++,
                Relation = visibleRelation,
            });
            settings.Add(new SettingItemBoolean(name + g.qf.냎낦(), autoScaleFont, sortIndex++)
            {
                Text = loc._(g.qf.냎낽(), null, g.qf.냎냸()),
                SortIndex = sortIndex++,
                Relation = visibleRelation
            });
            settings.Add(new SettingItemFont(name + g.qf.냎냵(), font.RawFont, sortIndex++)
            {
                Text = loc._(g.qf.낒냵(), null, g.qf.냎냸()),
                SortIndex = sortIndex++,
                Relation = visibleRelation
            });
            settings.Add(new SettingItemColor(name + g.qf.냎냚(), Color, sortIndex)
            {
                Text = loc._(g.qf.넌낡(), null, g.qf.냎냸()),
                SortIndex = sortIndex++,
                Relation = visibleRelation
            });
            return settings;
        }
        public void ApplySettings(IList<SettingItem> settings)
        {
            // Each key is looked up on its own, and a missing item leaves that property as it was.
            // The casts throw if an item holds a value of another type.
            Dictionary<string, SettingItem> holder = new SettingsHolder(settings);
            if (holder.TryGetValue(name + g.qf.냎남(), out var enabledItem))
            {
                Enabled = (bool)enabledItem.Value;
            }

            if (holder.TryGetValue(name + g.qf.냎낸(), out var textItem))
            {
                customText = (string)textItem.Value;
            }

            if (holder.TryGetValue(name + g.qf.냎낦(), out var autoScaleItem))
            {
                autoScaleFont = (bool)autoScaleItem.Value;
            }
            if (holder.TryGetValue(name + g.qf.냎냵(), out var fontItem))
            {
                font.RawFont = (Font)fontItem.Value;
            }

            if (holder.TryGetValue(name + g.qf.냎냚(), out var colorItem))
            {
                // Goes through the Color setter, so a new colour also replaces Brush.
                Color = (Color)colorItem.Value;
            }
        }
        /// <summary>
        /// With auto-scaling on, the size comes from ScalableFont.GetScaledFont, which takes the
        /// smaller of the sizes picked for width and height.
        /// </summary>
        public Font GetFont(int widthScaling, int heightScaling)
        {
            if (!autoScaleFont)
            {
                return font.RawFont;
            }
            return font.GetScaledFont(widthScaling, heightScaling);
        }

        public void Dispose()
        {
            font.Dispose();
        }
    }
}
