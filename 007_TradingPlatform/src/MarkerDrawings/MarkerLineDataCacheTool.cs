/*
 * Specialises the multi-point line into a wide, translucent marker stroke. It reports the
 * ray-segment type and raises the inherited width of 3 to 20. It recolours the stroke on every
 * theme change and lets the width editor go up to 30.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.String;

namespace MarkerDrawings
{
    internal class MarkerLineDataCacheTool : LineDrawings.MultiPointLineDataCacheTool
    {
        public override DrawingType Type => DrawingType.RaySegment;

        public MarkerLineDataCacheTool()
        {
            Width = 20;
        }

        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            // Alpha 80 out of 255 keeps the marker see-through. It is set after the base handler,
            // so this is the colour the method leaves in place.
            Color = Color.FromArgb(80, Application.Instance.Themes.SelectedTheme.WarningColor);
        }

        public override System.Collections.Generic.IList<SettingItem> Settings
        {
            get
            {
                System.Collections.Generic.IList<SettingItem> settings = base.Settings;
                if (settings.GetItemByName(SettingName.WIDTH_STYLE) is SettingItemLineOptions settingItemLineOptions2 && settingItemLineOptions2.Value is LineOptions lineOptions2)
                {
                    lineOptions2.MaximumWidth = 30;
                }
                return settings;
            }
            set
            {
                base.Settings = value;
            }
        }
    }
}
