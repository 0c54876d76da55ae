/*
 * Holds a visibility flag and an index for a VWAP chart action; a new instance starts with
 * Visibility false and Index zero.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Utils
{
    public class VWAPChartActionDetails
    {
        private bool visibility;

        private int index;

        public bool Visibility { get => visibility; set => visibility = value; }

        public int Index { get => index; set => index = value; }

        public VWAPChartActionDetails()
        {
            Index = 0;
        }
    }
}
