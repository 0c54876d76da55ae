/*
 * Tracks which chart ids are hidden and saves that list through settings items.
 * SetVisibilityOnChart adds or removes an id, and IsAllowed reports whether a chart is shown. The
 * Settings getter writes one hidden integer item per id, named ChartId plus the id, and the setter
 * reads such items back.
 */
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ChartVisibilityConfig : ICustomizable
    {
        private const string CHART_ID = "ChartId";

        public ChartVisibilityConfig()
        {
            HiddenChartIdList = new List<long>();
        }

        public List<long> HiddenChartIdList;
        public IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> items = new List<SettingItem>();
                foreach (var item in this.HiddenChartIdList)
                {
                    // The cast keeps only the low 32 bits of the id, so an id outside the int
                    // range does not load back as itself; for example 4294967297 is stored as 1.
                    items.Add(new SettingItemInteger(
                        $"{CHART_ID}{item}", (int)item)
                    {
                        VisibilityMode = VisibilityMode.Hidden
                    });
                }
                return items;
            }
            // Loading appends to the current list without clearing it, skipping ids already present.
            // Any setting whose name contains ChartId is read as an id.
            set
            {
                SettingsHolder settings = new(value);
                foreach (var item in settings.Values)
                {
                    if (item.Name.Contains(CHART_ID) && !this.HiddenChartIdList.Contains(item.GetValue<int>()))
                    {
                        this.HiddenChartIdList.Add(item.GetValue<int>());
                    }
                }
            }
        }

        public void SetVisibilityOnChart(long chartId, bool visibility)
        {
            if (visibility)
            {
                this.HiddenChartIdList.Remove(chartId);
            }
            else
            {
                // Refusing duplicates keeps each id in the list at most once, so the single Remove
                // in the visible branch is enough to show the chart again.
                if(!this.HiddenChartIdList.Contains(chartId))
                    this.HiddenChartIdList.Add(chartId);
            }
        }

        public bool IsAllowed(long chartId)
        {
            // When nothing is hidden, every chart is allowed; the Contains test below would give
            // the same true result on an empty list.
            if (this.HiddenChartIdList.Count == 0)
                return true;

            return !this.HiddenChartIdList.Contains(chartId);
        }
    }
}
