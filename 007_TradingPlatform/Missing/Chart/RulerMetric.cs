// Chart centre: the chart ruler's (InfoLineRenderer) pieces under the obfuscated names its
// files use. They were written here from their callers; they are the repository's info-window item generation of
// Plugins/ChartTools: the base of the ruler's metrics RulerMetric (one label/value row of the ruler's table) is
// InfoWindowItem (GetValue = 낿, Update = 낒, GetLabelBounds/GetValueBounds = 낿/낒(graphics), Draw = 낿(graphics, …)),
// the ruler's look RulerDefinition is InfoWindowDefinition (line, fills, fonts and colours; theme, settings). Only the names are
// mapped here.
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins.ChartTools;

namespace 냣
{
    internal abstract class RulerMetric : InfoWindowItem
    {
        protected readonly RulerDefinition tool;

        protected RulerMetric(RulerDefinition tool) : base(tool)
        {
            this.tool = tool;
            // the ruler measures its rows before it is first localized
            this.Localize();
        }

        /// <summary>What a metric shows when it has nothing to measure (e.g. no risk limit set).</summary>
        protected static string EMPTY_VALUE => g.qf.낒낤();

        /// <summary>The metric's value for the measured span (null: nothing to show).</summary>
        protected abstract string 낿(너.MeasureData measure);

        protected override string GetValue(너.MeasureData data) => this.낿(data);

        internal void 낒(너.MeasureData measure) => this.Update(measure);

        internal SizeF 낿(Graphics graphics) => this.GetLabelBounds(graphics);

        internal SizeF 낒(Graphics graphics) => this.GetValueBounds(graphics);

        internal void 낿(Graphics graphics, SolidBrush labelBrush, SolidBrush valueBrush, int labelLeft, int valueLeft, int top)
            => this.Draw(graphics, labelBrush, valueBrush, labelLeft, valueLeft, top);
    }

    internal class RulerDefinition : InfoWindowDefinition
    {
    }
}
