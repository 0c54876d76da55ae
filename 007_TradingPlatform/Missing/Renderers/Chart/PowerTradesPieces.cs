// Chart centre: pieces the power-trades settings call, absent from the repository; written from their
// calls: the kinds of power-trades markers (their items' indexes), the settings' "take this item as that kind and do"
// helpers, the item's reset, the sound file filter, the settings' hidden texts (markers) and the render items'
// defaults and templates.
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades
{
    /// <summary>The power-trades markers, in the order of their items (the value is the item's index).</summary>
    public enum PowerTradesType
    {
        Buy_Imbalance,
        Delta_Imbalance,
        Sell_Imbalance,
        DomPointer,
        CumDelta,
    }

    public partial class PowerTradesRendererItemSettings
    {
        /// <summary>Back to the default filters.</summary>
        internal void ResetSettingsToDefault() => this.SetBackSettings();
    }

    /// <summary>The file filters of the power-trades settings' file pickers.</summary>
    internal static class FilterType
    {
        public const string SoundFile = FilesHelper.DEFAULT_SOUND_EXTENSION_FILTER;
    }

    /// <summary>Stand-in for the hidden string holder SettingsResources (texts absent): markers made from the names.</summary>
    internal static class SettingsResources
    {
        public const string DeltaAlert = "{SettingsResources.DeltaAlert}";
        public const string StyleLong = "{SettingsResources.StyleLong}";
        public const string StyleShort = "{SettingsResources.StyleShort}";
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class SettingItemCastExtensions
    {
        /// <summary>The setting as the given kind, or null when it is missing or of another kind.</summary>
        public static T Cast<T>(this SettingItem item) where T : SettingItem => item as T;

        /// <summary>Runs the action on the setting when there is one.</summary>
        public static void Execute<T>(this T item, Action<T> action) where T : SettingItem
        {
            if (item != null)
                action(item);
        }
    }

    /// <summary>The chart's render items' (power-trades markers) default settings and templates.</summary>
    internal sealed class TemplatesManager
    {
        private const string Group = "PowerTradesRenderItem";

        public static TemplatesManager Instance { get; } = new TemplatesManager();

        private readonly ChartObjectTemplatesStore store = new ChartObjectTemplatesStore();

        /// <summary>The saved default settings of the render items, or null when none were saved.</summary>
        public IList<SettingItem> GetUserRendererSettings()
        {
            var settings = this.store.GetDefault(Group);
            return settings == null || settings.Count == 0 ? null : settings;
        }

        public void SetRenderItemAsDefault(ICustomizable item) => this.store.SetDefault(Group, item);

        public void RenderItemSaveAsTemplate(ICustomizable item) => this.store.SaveAsTemplate(Group, item);

        public IChartObjectTemplate[] GetTemplatesForRenderItem(ICustomizable item) => this.store.GetTemplates(Group);

        public void ApplyRenderItemTemplate(IChartObjectTemplate template, ICustomizable item, object chart) => this.store.ApplyTemplate(template, item);

        public void RenderItemRenameTemplate(IChartObjectTemplate template) => this.store.RenameTemplate(template);

        public void RenderItemRemoveTemplate(IChartObjectTemplate template) => this.store.DeleteTemplate(template);
    }
}
