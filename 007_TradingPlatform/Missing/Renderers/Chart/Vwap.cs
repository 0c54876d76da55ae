// Absent from the repository: the VWAP renderer's data extender, its deviation bands and price calculator, written
// from ChartVwapRenderer and VwapRendererSettings; a deviation band is the settings' STD band. (the
// loader, line drawer and forward-extension drawer once written here are gone: the renderer now uses the repository's
// VwapDataRenderer and 너.VwapForwardExtensions, and the data cache 난.VwapDataCache in Missing/Vwap.)
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using PluginHelpers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>Carries the loaded VWAP over the chart's bars: each bar of the main history gets the VWAP value at its time, within the active sessions.</summary>
    internal sealed class VwapDataExtender
    {
        private readonly 난.VwapDataCache loader;
        private readonly VwapRendererSettings settings;
        private HistoricalData lastHistory;
        private ISessionsContainer lastSessions;

        public VwapDataExtender(난.VwapDataCache loader, VwapRendererSettings settings)
        {
            this.loader = loader;
            this.settings = settings;
        }

        /// <summary>The VWAP value by bar time (ticks) of the main history.</summary>
        public IReadOnlyDictionary<long, double> Values { get; private set; } = new Dictionary<long, double>();

        /// <summary>Extends again over the history and sessions of the last call.</summary>
        public void Extend()
        {
            if (this.lastHistory != null)
                this.Extend(this.lastHistory, this.lastSessions);
        }

        public void Extend(HistoricalData mainHistory, ISessionsContainer sessions)
        {
            this.lastHistory = mainHistory;
            this.lastSessions = sessions;
            var vwap = this.loader.HistoricalData;
            var values = new Dictionary<long, double>();
            if (mainHistory != null && vwap != null && vwap.Count > 0)
            {
                int v = 0;
                IVwapHistoryItem current = null;
                for (int i = 0; i < mainHistory.Count; i++)
                {
                    var bar = mainHistory[i, SeekOriginHistory.Begin];
                    while (v < vwap.Count && vwap[v, SeekOriginHistory.Begin].TicksLeft <= bar.TicksLeft)
                        current = vwap[v++, SeekOriginHistory.Begin] as IVwapHistoryItem ?? current;
                    if (current != null && (sessions == null || sessions.ContainsDate(bar.TimeLeft)))
                        values[bar.TicksLeft] = current.Value;
                }
            }
            this.Values = values;
        }
    }

    /// <summary>The price of a VWAP band: the VWAP value moved by the band's offset.</summary>
    internal static class VwapPriceCalculator
    {
        public static double CalculateVwapPriceLine(IVwapHistoryItem item, double deviationValue) => 난.난낣.낿(item, deviationValue);
    }
}

// The band is the type the forward extensions name 냣.Deviation (the settings' name Deviation is joined to it
// in Missing/Vwap/VwapJoins.cs).
namespace 냣
{
    using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder;

    /// <summary>A deviation band of the VWAP: the settings' STD band, with the offset it gives at an item.</summary>
    internal sealed class Deviation : STD
    {
        public Deviation(int id, double value) : base(id, value)
        {
        }

        /// <summary>The band's distance from the VWAP at the item (coefficient or percent, as set).</summary>
        public double DeviationValueFunc(IVwapHistoryItem item) => this.CalculateCurrentValue(item);

        /// <summary>The band's distance from the VWAP at the item (the line renderer's and the VWAP drawing's name).</summary>
        public double Calculate(IVwapHistoryItem item) => this.CalculateCurrentValue(item);

        /// <summary>The band's distance from the VWAP at the item (the forward extensions' and alerts' name).</summary>
        public double 낿(IVwapHistoryItem item) => this.CalculateCurrentValue(item);

        /// <summary>Back to the band's defaults (its label kept).</summary>
        public void SetDefaultValues() => this.ResetParameters();

        /// <summary>Takes the theme's colours for its lines, area and label.</summary>
        public void SetStyles() => this.SetTheme();

        /// <summary>
        /// Takes the band's edited settings. Any change of a band makes the settings rebuild their list of enabled bands;
        /// a change of what is shown or of the values also asks for the forward extensions again. The VWAP itself
        /// (basePeriodChanged) needs no recalculation: a band is computed from each item's coefficients.
        /// </summary>
        public void Validate(IList<SettingItem> settings, ref bool forwardExtensionsChanged, ref bool basePeriodChanged, ref bool deviationsChanged, bool allowAlerts)
        {
            bool wholeHistory = false, recalculate = false, redraw = false;
            this.Update(settings, ref wholeHistory, ref recalculate, ref redraw, allowAlerts);
            forwardExtensionsChanged |= wholeHistory || recalculate;
            deviationsChanged |= wholeHistory || recalculate || redraw;
        }
    }
}
