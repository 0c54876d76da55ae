/*
 * Defines a one-point chart drawing tool that shows a formatted price label with separate fill and
 * border colours. The constructor sets a single anchor point, an opaque grey fill, a white border
 * and a teal brush for the price point. The context-menu and full settings getters both start from
 * the base lists, remove entries this label does not offer, and append one colour-pair item under
 * the same key. Each setter reads that pair back through SetColors, so the pair order in each
 * getter must match the unpacking in its matching setter.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Recentrer
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    internal class PriceLabelDataCacheTool : FillableDataCacheTool
    {
        private string formatedPrice;
        private Brush pricePointBrush;

        public override DrawingType Type => DrawingType.Unknown;
        /// <summary>
        /// Gets or sets the formated string that will display.
        /// </summary>
        public string FormatedPrice
        {
            get => this.formatedPrice;
            internal set => this.formatedPrice = value;
        }
        /// <summary>
        /// Gets the brush that is used to draw the price point.
        /// </summary>
        public Brush PricePointBrush
        {
            get => this.pricePointBrush;
            private set => this.pricePointBrush = value;
        }
        #region Fields

        internal double currentPrice = double.NaN;
        internal double tickSize = 1E-05;
        internal double priceStep = 1E-05;
        internal int precision = 10;
        #endregion Fields

        /// <summary>
        /// Initializes a new instance of the <see cref="PriceLabelDataCacheTool"/> class.
        /// </summary>
        public PriceLabelDataCacheTool()
        {
            // One anchor point, consistent with MinPointsCount and MaxPointsCount both being 1.
            this.InitPoints(1);
            this.InitBlock();
            // 255 makes the tool's colours fully opaque.
            this.ColorAlpha = 255;
            // SetColors takes the fill first, so the fill is grey (112,112,112) and the border is
            // white.
            this.SetColors(Color.FromArgb(112, 112, 112), Color.White);
            this.PricePointBrush = new SolidBrush(Color.FromArgb(8, 118, 145));
        }
        /// <summary>
        /// Gets or sets the context settings.
        /// </summary>
        public override IList<SettingItem> ContextSettings
        {
            get
            {
                var settings = base.ContextSettings;
                // The holder is built from the same list that is then edited, so items found
                // through it are removed from the list returned to the caller.
                var dic = new SettingsHolder(settings);
                if (dic.TryGetValue(nameof(Loc._HLVLA_TextStyle), out var item))
                {
                    _ = settings.Remove(item);
                }
                if (dic.TryGetValue(nameof(Loc._HLVLA_Alignment), out var colorItem))
                {
                    _ = settings.Remove(colorItem);
                }
                // This pair lists the border first and the background second; the context setter
                // depends on that order when it unpacks the pair.
                settings.Add(new SettingItemPairColor(nameof(Loc._SyncLine), new PairColor(this.Color, this.FillColor, loc._(nameof(Loc._Border)), loc._(nameof(Loc._Background))), 0)
                {
                    Text = loc._(nameof(Loc._Colors)),
                });
                return settings;
            }

            set
            {
                base.ContextSettings = value;
                var settings = new SettingsHolder(value);
                if (settings.TryGetValue(nameof(Loc._SyncLine), out var item))
                {
                    var colors = (PairColor)item.Value;
                    // Color2 is the background and becomes the fill, and Color1 is the border;
                    // with the defaults, a pair of (white, grey) restores a grey fill and a white
                    // border.
                    this.SetColors(colors.Color2, colors.Color1);
                }

                // After a context-menu edit, this setter calls SettingsChanged; the Settings
                // setter below does not.
                this.SettingsChanged();
            }
        }
        /// <summary>
        /// Gets or sets the settings.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings; 
                var dic = new SettingsHolder(settings);
                if (dic.TryGetValue(nameof(Loc._TLA_Value), out var item))
                {
                    _ = settings.Remove(item);
                }
                if (dic.TryGetValue(nameof(Loc._SecondLine), out var item3))
                {
                    _ = settings.Remove(item3);
                }
                settings.Add(new SettingItemFont(nameof(Loc._Font), this.Font, 33)
                {
                    Text = loc._(nameof(Loc._Text)),
                });
                // This pair uses the opposite order from the context menu, background first and
                // border second, under the same key, so the two setters unpack it differently.
                settings.Add(new SettingItemPairColor(nameof(Loc._SyncLine), new PairColor(this.FillColor, this.Color, loc._(nameof(Loc._Background)), loc._(nameof(Loc._Border))), 35)
                {
                    Text = loc._(nameof(Loc._Colors)),
                });
                return settings;
            }

            set
            {
                base.Settings = value;

                var dic = new SettingsHolder(value);
                if (dic.TryGetValue(nameof(Loc._Font), out var item))
                {
                    // The cast assumes the item under this key still holds a Font, as the getter
                    // creates it.
                    this.Font = (Font)item.Value; 
                }
                if (dic.TryGetValue(nameof(Loc._SyncLine), out var item3))
                {
                    var colors = (PairColor)item3.Value;
                    // Here Color1 is the background and becomes the fill, matching the order used
                    // by this getter.
                    this.SetColors(colors.Color1, colors.Color2);
                }
            }
        }

        /// <summary>
        ///  Gets the number of max points.
        /// </summary>
        public override int MaxPointsCount => 1;

        /// <summary>
        /// Gets the number of min points.
        /// </summary>
        public override int MinPointsCount => 1;

        /// <summary>
        /// The parameter order is fill first, then border, and every call above relies on it.
        /// </summary>
        private void SetColors(Color fillColor, Color borderColor)
        {
            this.FillColor = fillColor;
            this.Color = borderColor;
        }
    }
}
