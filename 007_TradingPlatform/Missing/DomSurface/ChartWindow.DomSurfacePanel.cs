// DOM surface panel: the check of the window's own horizontal scale that 046's DOM surface panel calls
// after it sets its chart up: the current scale is snapped to the active zoom levels, as the chart's zoom does.
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class ChartWindow
    {
        public void CheckAndSetXScale() => CheckAndSetXScale((int)Math.Round(XScale));
    }
}
