using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>The cluster chart's default settings (taken by every new cluster chart) and its templates.</summary>
    public class ClusterChartDefaultSettingsManager
    {
        private const string Group = "ClusterChart";

        public static ClusterChartDefaultSettingsManager Instance { get; } = new ClusterChartDefaultSettingsManager();

        private readonly ChartObjectTemplatesStore store = new ChartObjectTemplatesStore();

        /// <summary>The store behind the manager (the window asking template names is set on it).</summary>
        public ChartObjectTemplatesStore Store => this.store;

        /// <summary>Forgets the saved defaults when <paramref name="reset"/> is set; else keeps them.</summary>
        public void Initialize(bool reset)
        {
            if (reset)
                this.store.SetDefault(Group, new Holder());
        }

        /// <summary>The saved default settings, or null when none were saved.</summary>
        public IList<SettingItem> Load()
        {
            var settings = this.store.GetDefault(Group);
            return settings == null || settings.Count == 0 ? null : settings;
        }

        public void Save(ICustomizable renderer) => this.store.SetDefault(Group, renderer);

        public void SaveAsTemplate(ICustomizable renderer) => this.store.SaveAsTemplate(Group, renderer);

        public IChartObjectTemplate[] GetTemplates(ICustomizable renderer) => this.store.GetTemplates(Group);

        public void ApplyTemplate(IChartObjectTemplate template, ICustomizable renderer, object chart) => this.store.ApplyTemplate(template, renderer);

        public void RenameTemplate(IChartObjectTemplate template) => this.store.RenameTemplate(template);

        public void RemoveTemplate(IChartObjectTemplate template) => this.store.DeleteTemplate(template);

        /// <summary>Empty settings (what a reset leaves).</summary>
        private sealed class Holder : ICustomizable
        {
            public IList<SettingItem> Settings { get; set; } = new List<SettingItem>();
        }
    }
}
