using System.Collections.Generic;
using System.Drawing;

namespace TradingPlatform.BusinessLayer
{
    public abstract partial class Indicator
    {
        private readonly Dictionary<System.DateTime, IndicatorBarAppearance> barAppearances = new Dictionary<System.DateTime, IndicatorBarAppearance>();

        /// <summary>Colours a bar of the chart's main series (offset from the newest bar); empty colours keep the
        /// series' own (the chart's cash item series asks each indicator for its bars).</summary>
        public void SetBarColor(Color barColor, Color borderColor = default, Color wickColor = default, int offset = 0)
        {
            lock (this.barAppearances)
                this.barAppearances[this.Time(offset)] = new IndicatorBarAppearance { BarColor = barColor, BorderColor = borderColor, WickColor = wickColor };
        }

        /// <summary>The appearance the indicator gave a bar (offset from the newest bar), or null.</summary>
        public IndicatorBarAppearance GetBarAppearance(int offset)
        {
            lock (this.barAppearances)
                return this.barAppearances.Count > 0 && this.barAppearances.TryGetValue(this.Time(offset), out var appearance) ? appearance : null;
        }
    }
}
