// Chart centre: what the cluster chart reads of a profile content: its extension lines (its misc settings
// when they are extension lines) and its value alerts.
global using VolumeProfileCustomColoringManager = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.CustomColoringManager;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    public partial class VolumeProfileContentSettings
    {
        /// <summary>The content's POC extension lines; a content made without them (the footprint's general content) has
        /// lines that are never switched on (the cluster chart's POC extension calculator reads every content's).</summary>
        internal ExtensionLineSettings ExtensionLineSettings => this.miscSettings as ExtensionLineSettings ?? NoExtensionLines;

        private static readonly ExtensionLineSettings NoExtensionLines = new();

        /// <summary>The content's value alerts (a level's value of the content's field reaching the alert's value).</summary>
        internal List<VolumeProfileAlertSettings> Alerts { get; } = new List<VolumeProfileAlertSettings>();

        internal IEnumerable<VolumeProfileAlertSettings> GetAlerts() => this.Alerts;

        /// <summary>A content with its own custom colouring manager (the footprint's general content; null: its own new one).</summary>
        internal VolumeProfileContentSettings(int index, CustomColoringManager coloringManager, bool ownColoringManager = true)
            : this(index, (VolumeProfileMiscSettings)null)
        {
            if (coloringManager != null && ownColoringManager)
            {
                this.coloringManager = coloringManager;
                this.coloringManager.DataSource = this.Field;
            }
        }

        internal Pen GridPen => this.gridPen;

        internal CustomColoringManager CUSTOM_CELL_COLOR_MANAGER => this.coloringManager;
    }

    internal static class VolumeProfileMiscSettingsExtensions
    {
        /// <summary>Takes the edited misc items (extension lines take theirs; others keep none).</summary>
        public static void ApplySettings(this VolumeProfileMiscSettings settings, IList<SettingItem> items, ref bool reloadChart)
        {
            if (settings is ExtensionLineSettings lines && items != null)
                lines.ApplySettings(items, ref reloadChart);
        }

        /// <summary>The misc items under a relation and a separator group of the content's settings.</summary>
        public static IList<SettingItem> CreateSettings(this VolumeProfileMiscSettings settings, SettingItemRelation relation, SettingItemSeparatorGroup separatorGroup)
        {
            var items = settings.CreateSettings(relation as SettingItemRelationVisibility, null);
            foreach (var item in items)
            {
                item.Relation = relation;
                item.SeparatorGroup = separatorGroup;
            }
            return items;
        }

        public static void Dispose(this VolumeProfileMiscSettings settings) => (settings as System.IDisposable)?.Dispose();

        /// <summary>The pen dash style of a line style (the chart's custom styles as their nearest dash).</summary>
        public static DashStyle ToDashStyle(this LineStyle style) => style switch
        {
            LineStyle.Dash or LineStyle.Custom2 => DashStyle.Dash,
            LineStyle.Dot => DashStyle.Dot,
            LineStyle.DashDot or LineStyle.Custom1 => DashStyle.DashDot,
            LineStyle.Custom3 => DashStyle.DashDotDot,
            _ => DashStyle.Solid,
        };
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A value alert of a profile content: on when enabled, fires at the value (a negative value: at or below
    /// it), only inside the sessions when a sessions container is set, and plays its sound.</summary>
    internal sealed class VolumeProfileAlertSettings
    {
        public bool EnabledAlert { get; set; }

        public double Value { get; set; }

        public ISessionsContainer SessionsContainer { get; set; }

        public string CustomAlertSoundPath { get; set; } = string.Empty;
    }
}
