// Chart centre: the cluster chart's range statistics, absent from the repository; written from the
// renderer's calls. The custom colouring scales a level's value against the largest (or, for a negative delta, the
// smallest) value of its field among the levels of the bars of the same session.
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>Over which bars the extremes are taken: the bars of the session that holds the bar.</summary>
    internal enum ClusterChartCalculationMode
    {
        Session,
    }

    /// <summary>The extremes of the levels' values by field and session of the cluster chart's history.</summary>
    internal sealed class ClusterChartEventHandler
    {
        private readonly object sync = new object();
        private readonly Dictionary<(VolumeAnalysisField, long), (double Min, double Max)> cache = new();
        private long lastSessionStart = long.MinValue;

        public ClusterChartCalculationMode CalculationMode { get; set; }

        public HistoricalData HistoricalData { get; set; }

        public ISessionsContainer SessionContainer { get; set; }

        public TimeZone TimeZone { get; set; }

        /// <summary>The fields the chart shows; their extremes are the ones asked for.</summary>
        public VolumeAnalysisField[] DataSources { get; set; } = Array.Empty<VolumeAnalysisField>();

        /// <summary>The handler keeps no settings of its own.</summary>
        public IList<SettingItem> Settings
        {
            get => this.GetSettings(null, null);
            set { }
        }

        public IList<SettingItem> GetSettings(object owner, SettingItemSeparatorGroup separatorGroup) => new List<SettingItem>();

        public double GetMaxValue(VolumeAnalysisField field, long time) => this.GetRange(field, time).Max;

        public double GetMinValue(VolumeAnalysisField field, long time) => this.GetRange(field, time).Min;

        /// <summary>Forgets the extremes of the newest session (its last bar still changes); the others stay.</summary>
        public void CleanUpTimeData()
        {
            lock (this.sync)
            {
                foreach (var key in this.cache.Keys.Where(k => k.Item2 >= this.lastSessionStart).ToList())
                    this.cache.Remove(key);
            }
        }

        private (double Min, double Max) GetRange(VolumeAnalysisField field, long time)
        {
            var history = this.HistoricalData;
            if (history == null)
                return (0, 0);
            var (from, to) = this.GetSession(time);
            lock (this.sync)
            {
                if (this.cache.TryGetValue((field, from), out var range))
                    return range;
                double min = double.MaxValue, max = double.MinValue;
                for (int i = 0; i < history.Count; i++)
                {
                    var item = history[i, SeekOriginHistory.Begin];
                    if (item == null || item.TicksLeft < from || item.TicksLeft >= to || item.VolumeAnalysisData?.PriceLevels == null)
                        continue;
                    foreach (var level in item.VolumeAnalysisData.PriceLevels.Values)
                    {
                        double value = level.GetValue(field);
                        if (double.IsNaN(value))
                            continue;
                        min = Math.Min(min, value);
                        max = Math.Max(max, value);
                    }
                }
                range = min > max ? (0, 0) : (min, max);
                this.cache[(field, from)] = range;
                this.lastSessionStart = Math.Max(this.lastSessionStart, from);
                return range;
            }
        }

        /// <summary>The session (UTC ticks, end excluded) that holds the time: the sessions container's session, else the
        /// day in the chart's time zone.</summary>
        private (long From, long To) GetSession(long time)
        {
            var utc = new DateTime(time, DateTimeKind.Utc);
            var session = this.SessionContainer?.GetSessionInterval(utc) ?? default;
            if (!session.IsEmpty)
                return (session.From.Ticks, session.To.Ticks + 1);
            var zone = this.TimeZone;
            var day = (zone != null ? zone.ConvertFromUTC(utc) : utc).Date;
            var start = zone != null ? zone.ConvertToUTC(day) : day;
            return (start.Ticks, start.AddDays(1).Ticks);
        }
    }
}
