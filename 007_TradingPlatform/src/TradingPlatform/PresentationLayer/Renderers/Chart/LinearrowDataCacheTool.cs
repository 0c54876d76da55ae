/*
 * Line drawing that ends in an arrowhead. The constructor puts an arrow cap on the inherited Pen,
 * turns off data formatting and forces a solid line. The settings getter takes the base list and
 * hides the label, font, custom-text, data-format, width and second-line items. It leaves them in
 * the list, so the setter passes them back to the base unchanged.
 */
using System.Collections.Generic;
using System.Drawing.Drawing2D;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class LineArrowDataCacheTool : LineDataCacheTool
    {
        public override DrawingType Type => DrawingType.LineArrow;

        public LineArrowDataCacheTool()
        {
            // GDI+ arguments are width 12, height 9 and isFilled false, giving an unfilled
            // arrowhead; GDI+ scales the cap by the pen width.
            var cap = new AdjustableArrowCap(12, 9, false);
            Pen.CustomEndCap = cap;
            dataFormat = DataFormat.None;
            Style = LineStyle.Solid;
        }

        public override System.Collections.Generic.IList<SettingItem> Settings
        {
            get 
            {
                System.Collections.Generic.IList<SettingItem> settings = base.Settings;
                // Items are looked up by name; a name missing from the base list is simply
                // skipped, so nothing fails if a base class does not add it.
                var settingsHolder = new SettingsHolder(settings);
                if(settingsHolder.TryGetValue(nameof(Font), out var item))
                {
                    item.VisibilityMode = VisibilityMode.Hiden;
                }
                if(settingsHolder.TryGetValue(nameof(FontColor), out item))
                {
                    item.VisibilityMode = VisibilityMode.Hiden;
                }
                if(settingsHolder.TryGetValue("LineColor2", out item))
                {
                    item.VisibilityMode = VisibilityMode.Hiden;
                }
                if(settingsHolder.TryGetValue("LineStyle2", out item))
                {
                    item.VisibilityMode = VisibilityMode.Hiden;
                }
                if(settingsHolder.TryGetValue("LineAlignment", out item))
                {
                    item.VisibilityMode = VisibilityMode.Hiden;
                }
                if(settingsHolder.TryGetValue("LabelAlignment", out item))
                {
                    item.VisibilityMode = VisibilityMode.Hiden;
                }
                if(settingsHolder.TryGetValue(nameof(dataFormat), out item))
                {
                    item.VisibilityMode = VisibilityMode.Hiden;
                }
                if(settingsHolder.TryGetValue("ShowLabel", out item))
                {
                    item.VisibilityMode = VisibilityMode.Hiden;
                }
                if(settingsHolder.TryGetValue(nameof(CustomText), out item))
                {
                    item.VisibilityMode = VisibilityMode.Hiden;
                }
                // Width is hidden as well, so the dialog offers no control to change the line
                // width for this drawing.
                if(settingsHolder.TryGetValue(nameof(Width), out item))
                {
                    item.VisibilityMode = VisibilityMode.Hiden;
                }
                return settings;
            }
            set
            {
                // The full list, hidden items included, goes to the base unchanged; this class
                // reads nothing of its own from it.
                base.Settings = value;
            }
        }
    }
}
