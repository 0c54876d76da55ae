using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A named copy of a chart object's settings (a drawing tool's, a cluster chart's), kept for its group.</summary>
    public class DrawingTemplate : IChartObjectTemplate
    {
        public string Name { get; set; }
        public string Group { get; }
        public IList<SettingItem> Settings { get; }

        public DrawingTemplate(string name, string group, IList<SettingItem> settings)
        {
            this.Name = name;
            this.Group = group;
            this.Settings = settings ?? new List<SettingItem>();
        }
    }
}
