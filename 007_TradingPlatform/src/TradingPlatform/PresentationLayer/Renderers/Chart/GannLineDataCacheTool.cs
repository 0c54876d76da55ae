/*
 * Gann line placed by a single anchor point. Its point count is fixed at one. The only setting it
 * adds to the base list is the mirrored flag, which the getter writes and the setter reads back
 * under the same key.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class GannLineDataCacheTool : BaseGannDataCacheTool
    {
        public override DrawingType Type { get { return DrawingType.GannLine; } }
        public GannLineDataCacheTool()
        {
            InitPoints(1);
        }
        public override int MaxPointsCount
        {
            get
            {
                return 1;
            }
        }
        public override int MinPointsCount
        {
            get
            {
                return 1;
            }
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;
                settings.Add(new SettingItemBoolean(g.qf.냮냹(), mirrored, 1) { Text = loc._(g.qf.냮넉(), defValue: g.qf.냮냓()) });
                return settings;
            }
            set
            {
                base.Settings = value;
                var sH = new SettingsHolder(value);
                // If the key is absent, mirrored keeps its current value. A value that is present
                // must be a bool, because it is cast directly.
                if (sH.TryGetValue(g.qf.냮냹(), out SettingItem v))
                    mirrored = (bool)v.Value;
            }
        }
    }
}
