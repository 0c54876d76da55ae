// Absent from the repository: pieces of the cluster (footprint) chart, written from ClusterChartRenderer and the
// volume profile content settings: a bar's cluster data (the repository's ClusterBarData) and the POC extension lines'
// settings, which are the content settings' "misc" settings (VolumeProfileMiscSettings); their calculator is
// src/_/PocExtensionCalculator.cs (난.PocExtensionCalculator), which names these settings ExtensionLineSettings.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A bar's cluster data as the cluster chart draws it: its volume analysis, time and symbol (the repository's ClusterBarData).</summary>
    internal sealed class ClusterChartHistoryItemData : ImbalanceData.ClusterBarData
    {
        public ClusterChartHistoryItemData(VolumeAnalysisData volumeAnalysisData, long utcTimeTicks, Symbol symbol)
            : base(volumeAnalysisData)
        {
            this.UtcTimeTicks = utcTimeTicks;
            this.Symbol = symbol;
        }
    }

    /// <summary>
    /// The "other" settings of a volume profile content (its misc settings, VolumeProfileMiscSettings):
    /// whether the POC of the last bars is extended to the right until a later bar trades through it, how many bars,
    /// and the line's style. The content forwards its Enabled and Field to it.
    /// </summary>
    internal sealed class ExtensionLineSettings : VolumeProfileMiscSettings, IDisposable
    {
        public const string ExtendPocName = "ExtendPOCUntilIntersection";
        public const string NumberOfLastBarsName = "NumberOfLastBars";
        public const string PocLineName = "POCExtensionLine";

        private LineOptions pocLine = new() { Color = Color.Orange, Width = 1, LineStyle = LineStyle.Solid };

        public bool ExtendPOCUntilIntersection { get; set; }
        public int NumberOfLastBars { get; set; } = 10;

        /// <summary>Lines of POCs whose value is below FilterPOCValue are not drawn (no setting switches it on here).</summary>
        public bool UseFiltrationByValue { get; set; }
        public double FilterPOCValue { get; set; } = 100;

        /// <summary>The pen of the extension lines (from the line setting).</summary>
        public Pen PocPen { get; private set; } = new(Color.Orange, 1);

        public LineOptions PocLine
        {
            get => this.pocLine;
            set
            {
                this.pocLine = value ?? this.pocLine;
                var old = this.PocPen;
                this.PocPen = Utils.ProcessPen(this.pocLine.Color, this.pocLine.Width, this.pocLine.LineStyle);
                old?.Dispose();
            }
        }

        /// <summary>The settings, shown under the POC highlight switch (relation) in its group.</summary>
        public override IList<SettingItem> CreateSettings(SettingItemRelationVisibility srPOC, SettingItemRelationVisibility generalPOC) => new List<SettingItem>
        {
            new SettingItemBoolean(ExtendPocName, this.ExtendPOCUntilIntersection, 0) { Relation = srPOC },
            new SettingItemInteger(NumberOfLastBarsName, this.NumberOfLastBars, 1) { Minimum = 1, Maximum = 1000, Relation = srPOC },
            new SettingItemLineOptions(PocLineName, this.PocLine, 2) { Relation = srPOC },
        };

        /// <summary>Takes the edited values; the chart is to be reloaded when the lines change.</summary>
        public void ApplySettings(IList<SettingItem> settings, ref bool reloadChart)
        {
            if (settings.GetItemByName(ExtendPocName)?.Value is bool extend && extend != this.ExtendPOCUntilIntersection)
            {
                this.ExtendPOCUntilIntersection = extend;
                reloadChart = true;
            }
            if (settings.GetItemByName(NumberOfLastBarsName)?.Value is int count && count != this.NumberOfLastBars)
            {
                this.NumberOfLastBars = count;
                reloadChart = true;
            }
            if (settings.GetItemByName(PocLineName)?.Value is LineOptions line)
                this.PocLine = line;
        }

        public void Dispose() => this.PocPen?.Dispose();
    }
}
