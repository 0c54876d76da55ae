/*
 * Defines a line drawing tool that starts as a two-point drawing but accepts from 2 up to 200
 * points, drawn with width 3. Its settings list is the base list with the ray-type entry, when
 * present, switched to read-only, so the ray type is shown but cannot be edited. Assigned settings
 * go straight to the base.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.String;

namespace LineDrawings
{
    internal class MultiPointLineDataCacheTool : DataCacheTool
    {
        public override DrawingType Type => DrawingType.RayLine;

        public MultiPointLineDataCacheTool()
        {
            DrawingCreationType = DrawingCreationType.TwoPoint;
            InitPoints(2);
            Width = 3;
        }

        public override int MaxPointsCount => 200;

        public override int MinPointsCount => 2;

        public override System.Collections.Generic.IList<SettingItem> Settings
        {
            get
            {
                System.Collections.Generic.IList<SettingItem> settings = base.Settings;
                SettingItem itemByName = settings.GetItemByName("RayType");
                if (itemByName != null)
                {
                    itemByName.VisibilityMode = VisibilityMode.READ_ONLY;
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
