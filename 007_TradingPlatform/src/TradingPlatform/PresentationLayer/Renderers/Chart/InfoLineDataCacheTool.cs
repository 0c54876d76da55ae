/*
 * Keeps a two-point info-line drawing and the InfoLineRenderer it owns in step. Color, style and
 * width setters, Localize, ThemeChanged and the settings setter each update both the base drawing
 * and the renderer. The renderer is created first in the constructor, so the point setup, theme
 * and localization calls that follow can already reach it. The settings getter joins the base
 * items with the renderer's items and hides the "SolidLine" and Page entries. The setter hands one
 * incoming list to both.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class InfoLineDataCacheTool : DataCacheTool
    {
        public override DrawingType Type => DrawingType.InfoLine;

        private InfoLineRenderer renderer;

        internal InfoLineRenderer Renderer
        {
            get => renderer;
            private set => renderer = value;
        }

        public override Color Color
        {
            get => base.Color;
            set
            {
                if (Renderer != null) Renderer.LineColor = value;
                base.Color = value;
            }
        }

        public override LineStyle Style
        {
            get => base.Style;
            set
            {
                base.Style = value;
                if (Renderer != null) Renderer.LineStyle = value;
            }
        }

        public override int Width
        {
            get => base.Width;
            set
            {
                base.Width = value;
                if (Renderer != null) Renderer.LineWidth = value;
            }
        }

        public InfoLineDataCacheTool()
        {
            IsCloneAllowed = false;
            // Must come before ThemeChanged and Localize below: they use Renderer?., so a null
            // renderer here would make them skip it without error.
            Renderer = new InfoLineRenderer(null);
            InitPoints(2);
            ThemeChanged(false);
            Localize();
        }

        public override int MaxPointsCount => 2;
        public override int MinPointsCount => 2;

        public override void Localize()
        {
            base.Localize();

            Renderer?.Localize();
        }

        public override void ThemeChanged(bool applyToTable)
        {
            Renderer?.ThemeChanged(applyToTable);
            base.ThemeChanged(applyToTable);
        }

        public override System.Collections.Generic.IList<SettingItem> Settings
        {
            get
            {
                System.Collections.Generic.IList<SettingItem> settings = base.Settings;
                var settingsHolder = new SettingsHolder(settings);
                // Hidden items stay in the list, so they still come back through the setter; only
                // their visibility changes.
                if (settingsHolder.TryGetValue("SolidLine", out var item))
                {
                    item.VisibilityMode = VisibilityMode.Hiden;
                }
                // Renderer is not null-checked here; this relies on the constructor having set it.
                // The renderer items go after the base items, so the Page lookup below searches
                // both.
                settings.AddRange(Renderer.Settings);
                SettingItem settingItem = settings.GetItemByName(nameof(Page));
                if (settingItem != null)
                {
                    settingItem.VisibilityMode = VisibilityMode.Hiden;
                }
                return settings;
            }
            set
            {
                base.Settings = value;
                // The same list goes to both, so items added by the renderer in the getter reach
                // it again on save.
                Renderer.Settings = value;
            }
        }
    }
}
