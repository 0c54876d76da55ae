// DOM columns: what src/_'s volume-analysis column VolumeAnalysisRenderer (VolumeAnalysisRenderer.cs, the control's VolumeAnalysisRenderer)
// stands on and lacks, written from it: its base VolumeAnalysisRendererBase (a DOM column on 냤냒 with the last trade's size drawn on the last
// price's row, 낿, when ShowLTS), the colour processor VolumeAnalysisColors (a value threshold past which a level takes its own colours),
// the bar alignment, the reload kinds, the cell colouring kinds, the standard ranges IVolumeAnalysisRanges and the setting keys
// ScalperResource (a hidden table: markers made from each name), and the reload kind ReloadType (VolumeAnalysisRenderer's ReloadType) of the
// volume-profile table SimpleVolsProfileColumn. The control calls both by the written renderers' names (Refresh,
// ResetVolumeAnalysis/ResetCache, RestoreAnalysisFromCache/RestoreCachedValues, OnCustomTickSizeChanged): the columns'
// own reloads under them.
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace 냤
{
    /// <summary>The DOM columns of a volume analysis (see the file's head).</summary>
    internal abstract class VolumeAnalysisRendererBase : 냤냒
    {
        private readonly SolidBrush buyBrush = new(Color.Empty), sellBrush = new(Color.Empty), neutralBrush = new(Color.Empty), ltsBackBrush = new(Color.Empty);

        protected VolumeAnalysisRendererBase(ScalperGeneralSettings settings, DOMDataModelBase model, IModifierKeys modifierKeys) : base(settings, model, modifierKeys)
        {
        }

        /// <summary>The last trade's size is drawn on the last price's row.</summary>
        public bool ShowLTS { get; set; }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            var theme = Application.Instance.Themes.SelectedTheme;
            buyBrush.Color = theme.SuccessColor;
            sellBrush.Color = theme.DangerColor;
            neutralBrush.Color = theme.PrimaryTextColor;
            ltsBackBrush.Color = theme.SecondaryBackColor;
        }

        /// <summary>Draws the last trade's size on the last price's row, in the buy, sell or neutral colour of the price's
        /// last move.</summary>
        protected void 낿(Graphics gr, Font font, StringFormat format)
        {
            var model = 낒냁낫;
            if (model?.Items == null || double.IsNaN(model.CorrectLastPrice) || model.CurrentSize <= 0)
                return;
            int top = model.PriceToPixel(Rectangle.Top, model.CorrectLastPrice);
            if (top < Rectangle.Top || top > Rectangle.Bottom)
                return;
            var cell = new Rectangle(Rectangle.X, top, Rectangle.Width, model.Tick_HeightPixel);
            if (ltsBackBrush.Color.A > 0)
                gr.FillRectangle(ltsBackBrush, cell);
            var brush = model.CurrentPriceDirection == TradePriceDirection.Up ? buyBrush : model.CurrentPriceDirection == TradePriceDirection.Down ? sellBrush : neutralBrush;
            gr.DrawString(FormatQuantity(model.CurrentSize), font ?? ContentFont ?? 낒넑낤.MainTextFont, brush, cell, format ?? 낒낻냷);
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;
                settings.Add(new SettingItemColor(ScalperResource.hX, buyBrush.Color) { Text = "Buy".Localize() });
                settings.Add(new SettingItemColor(ScalperResource.hY, sellBrush.Color) { Text = "Sell".Localize() });
                settings.Add(new SettingItemColor(ScalperResource.hW, neutralBrush.Color) { Text = "Neutral".Localize() });
                settings.Add(new SettingItemColor(ScalperResource.hZ, ltsBackBrush.Color) { Text = ScalperResource.BackgroundColor.Localize() });
                return settings;
            }
            set
            {
                base.Settings = value;
                var settings = new SettingsHolder(value);
                if (settings.TryGetValue(ScalperResource.hX, out var item) && item.Value is Color buy)
                    buyBrush.Color = buy;
                if (settings.TryGetValue(ScalperResource.hY, out item) && item.Value is Color sell)
                    sellBrush.Color = sell;
                if (settings.TryGetValue(ScalperResource.hW, out item) && item.Value is Color neutral)
                    neutralBrush.Color = neutral;
                if (settings.TryGetValue(ScalperResource.hZ, out item) && item.Value is Color back)
                    ltsBackBrush.Color = back;
            }
        }

        public override void Dispose()
        {
            buyBrush.Dispose();
            sellBrush.Dispose();
            neutralBrush.Dispose();
            ltsBackBrush.Dispose();
            base.Dispose();
        }
    }

    /// <summary>The control's calls of the volume-profile table (the written renderer's names): a refresh recalculates the
    /// profiles (a restore reloads them from the vendor), a reset counts from now on, a restore of the reset the whole
    /// range again.</summary>
    internal partial class SimpleVolsProfileColumn
    {
        public void Refresh(TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.VolumeAnalysisRefreshMode mode)
        {
            if (mode == TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.VolumeAnalysisRefreshMode.Restore)
                ReloadAll();
            else
                Reload();
        }

        public void ResetCache() => Update();

        public void RestoreCachedValues() => Reload();

        public void OnCustomTickSizeChanged() => Reload();
    }

    /// <summary>The control's calls of the volume-analysis column: a refresh recalculates the range (a restore reloads it
    /// from the vendor), a reset counts from now on, a restore of the reset counts the whole range again.</summary>
    internal partial class VolumeAnalysisRenderer
    {
        public void Refresh(TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.VolumeAnalysisRefreshMode mode) => RequestReload(mode == TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.VolumeAnalysisRefreshMode.Restore ? ReloadType.Global : ReloadType.Full);

        public void ResetVolumeAnalysis() => Reload();

        public void RestoreAnalysisFromCache() => SetHistoryHigh();

        public void OnCustomTickSizeChanged() => RequestReload(ReloadType.Full);
    }

    /// <summary>Which side of the column a level's bar starts at.</summary>
    internal enum Alignment
    {
        Left,
        Right,
    }

    /// <summary>How a field's levels are coloured: as volumes, as one side's volumes, or as deltas (by their sign).</summary>
    internal enum VolumeSourceDataType
    {
        Volume,
        BuySell,
        BuySellDelta,
    }

    /// <summary>The setting keys of the volume-analysis columns (a hidden table: markers made from each name).</summary>
    internal static class ScalperResource
    {
        public const string Alignment = "{ScalperResource.Alignment}";
        public const string BackgroundColor = "{ScalperResource.BackgroundColor}";
        public const string CustomSessionProfile = "{ScalperResource.CustomSessionProfile}";
        public const string EnableLastTradedPrice = "{ScalperResource.EnableLastTradedPrice}";
        public const string Field = "{ScalperResource.Field}";
        public const string LTSContentAligment = "{ScalperResource.LTSContentAligment}";
        public const string LTSFont = "{ScalperResource.LTSFont}";
        public const string ProfileNegativeDeltaColor = "{ScalperResource.ProfileNegativeDeltaColor}";
        public const string ProfilePositiveDeltaColor = "{ScalperResource.ProfilePositiveDeltaColor}";
        public const string ProfilePositiveDeltaInVAColor = "{ScalperResource.ProfilePositiveDeltaInVAColor}";
        public const string ProfilePositiveDeltaOutOfVAColor = "{ScalperResource.ProfilePositiveDeltaOutOfVAColor}";
        public const string ProfileShowValueArea = "{ScalperResource.ProfileShowValueArea}";
        public const string ProfileValueAreaPercent = "{ScalperResource.ProfileValueAreaPercent}";
        public const string ProfileVolumeColor = "{ScalperResource.ProfileVolumeColor}";
        public const string Range = "{ScalperResource.Range}";
        public const string ShowVolumeProfile = "{ScalperResource.ShowVolumeProfile}";
        public const string hW = "{ScalperResource.hW}";
        public const string hX = "{ScalperResource.hX}";
        public const string hY = "{ScalperResource.hY}";
        public const string hZ = "{ScalperResource.hZ}";
    }
}

namespace 난
{
    /// <summary>The volume-analysis column's value colours: past a threshold (of the value's size) a level takes the
    /// colours set here, else the column's own (null brushes).</summary>
    internal sealed class VolumeAnalysisColors : IDisposable
    {
        private const string EnabledName = "{난냷.Enabled}", ThresholdName = "{난냷.Threshold}", ColorsName = "{난냷.Colors}";
        private readonly SolidBrush fore = new(Color.Empty), back = new(Color.Empty);
        private bool enabled;
        private double threshold;

        public (Brush, Brush) 낿(double value)
            => enabled && Math.Abs(value) >= threshold ? (fore, back) : (null, null);

        public void OnThemeChanged()
        {
            var theme = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme;
            fore.Color = theme.SecondaryBackColor;
            back.Color = theme.AccentColor;
        }

        public IEnumerable<SettingItem> 낿(SettingItemSeparatorGroup group, int sortIndex) => new SettingItem[]
        {
            new SettingItemBoolean(EnabledName, enabled, sortIndex) { Text = EnabledName, SeparatorGroup = group },
            new SettingItemDouble(ThresholdName, threshold, sortIndex + 1) { Text = ThresholdName, SeparatorGroup = group, Relation = new SettingItemRelationVisibility(EnabledName, true) },
            new SettingItemPairColor(ColorsName, new PairColor(fore.Color, back.Color, null, null), sortIndex + 2) { Text = ColorsName, SeparatorGroup = group, Relation = new SettingItemRelationVisibility(EnabledName, true) },
        };

        public void 낿(IList<SettingItem> settings)
        {
            var holder = new SettingsHolder(settings);
            if (holder.TryGetValue(EnabledName, out var item))
                enabled = (bool)item.Value;
            if (holder.TryGetValue(ThresholdName, out item))
                threshold = (double)item.Value;
            if (holder.TryGetValue(ColorsName, out item) && item.Value is PairColor colors)
                (fore.Color, back.Color) = (colors.Color1, colors.Color2);
        }

        public void Dispose()
        {
            fore.Dispose();
            back.Dispose();
        }
    }
}

namespace 너
{
    /// <summary>The kinds of a volume-analysis column's reload (ReloadType in VolumeAnalysisRenderer.cs), the stronger the greater: new
    /// trades from the last reload on (Local), from now on (Update), the whole range (Full), the whole range reloaded
    /// from the vendor (Global).</summary>
    internal enum ReloadType
    {
        None,
        Local,
        Update,
        Full,
        Global,
    }

    /// <summary>The ranges a volume-analysis column offers, and the current trading session's.</summary>
    internal interface IVolumeAnalysisRanges
    {
        static IEnumerable<KeyValuePair<string, DateTimeRange>> 낿() => new[]
        {
            new KeyValuePair<string, DateTimeRange>("1 hour", new DateTimeRange(Period.HOUR1, DateTimeRangeType.Last)),
            new KeyValuePair<string, DateTimeRange>("4 hours", new DateTimeRange(Period.HOUR4, DateTimeRangeType.Last)),
            new KeyValuePair<string, DateTimeRange>("1 day", new DateTimeRange(Period.DAY1, DateTimeRangeType.Last)),
            new KeyValuePair<string, DateTimeRange>("1 week", new DateTimeRange(Period.WEEK1, DateTimeRangeType.Last)),
        };

        /// <summary>The session of the DOM's sessions holding now.</summary>
        static DateTimeRange 낿(TradingPlatform.PresentationLayer.Renderers.Scalper.Model.DOMDataModelBase model)
        {
            var session = (model?.SessionsContainer ?? DefaultSessionsContainer.Instance).GetSessionInterval(Core.Instance.TimeUtils.DateTimeUtcNow);
            return new DateTimeRange(session.From, session.To);
        }
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils
{
    public static partial class VolumeProfileUtils
    {
        /// <summary>How the DOM's volume-analysis column colours a field: deltas by their sign, one side's figures in the
        /// side colours, the rest as volumes.</summary>
        internal static 냤.VolumeSourceDataType 낿(VolumeAnalysisField field) => GetFieldType(field) == VolumeAnalysisFieldGroup.Delta
            ? 냤.VolumeSourceDataType.BuySellDelta
            : field.ToString() is var name && (name.Contains("Buy") || name.Contains("Sell") || name.StartsWith("Ask") || name.StartsWith("Bid"))
                ? 냤.VolumeSourceDataType.BuySell : 냤.VolumeSourceDataType.Volume;
    }
}
