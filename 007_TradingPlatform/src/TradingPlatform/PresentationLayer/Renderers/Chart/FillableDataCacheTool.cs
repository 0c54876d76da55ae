/*
 * Base for chart tools that draw a filled area, holding a fill flag and a fill colour whose brush
 * is rebuilt whenever the colour changes. The colour is seeded from the tool's Color at
 * ColorAlpha, and it appears under the Fill key in both the context settings list and the full
 * settings list.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract class FillableDataCacheTool : DataCacheTool
    {
        public bool fill;

        private Color fillColor;
        public Color FillColor
        {
            get { return fillColor; }
            set
            {
                // Skipping equal colours avoids disposing and recreating the brush when the same
                // settings are applied again.
                if (fillColor == value)
                {
                    return;
                }

                fillColor = value;

                fillBrush?.Dispose();
                fillBrush = new SolidBrush(fillColor);
            }
        }

        private Brush fillBrush;
        public Brush FillBrush => fillBrush;

        public FillableDataCacheTool() : base()
        {
            // Because the virtual InitBlock is called here, overrides in derived classes run
            // before the bodies of their own constructors.
            InitBlock();
        }

        protected override void InitBlock()
        {
            base.InitBlock();

            fill = true;
            FillColor = Color.FromArgb(ColorAlpha, Color);
        }

        public override IList<SettingItem> ContextSettings
        {
            get
            {
                IList<SettingItem> result = base.ContextSettings;
                result.Add(new SettingItemColor(DrawingResources.Fill, FillColor, 0) { Text = ResourceLoader.Get("FillColor"), SortIndex = 1 });
                return result;
            }
            set
            {
                base.ContextSettings = value;
                var items = new SettingsHolder(value);

                if (items.TryGetValue(DrawingResources.Fill, out var item))
                {
                    FillColor = (Color)item.Value;
                }
                
                // Only the context settings setter raises SettingsChanged. The full Settings
                // setter below does not.
                SettingsChanged();
            }
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> result = base.Settings;
                result.Add(new SettingItemColor(DrawingResources.Fill, FillColor, 4) { Text = ResourceLoader.Get("FillColor") });
                return result;
            }
            set
            {
                base.Settings = value;
                var items = new SettingsHolder(value);

                if (items.TryGetValue(DrawingResources.Fill, out var item))
                {
                    FillColor = (Color)item.Value;
                }
            }
        }
    }
}
