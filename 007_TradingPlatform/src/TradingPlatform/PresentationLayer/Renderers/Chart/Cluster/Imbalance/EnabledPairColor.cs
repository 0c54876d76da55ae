/*
 * Pairs a BusinessLayer PairColor with an on/off flag; the constructor sets both, and both stay
 * writable through their properties afterwards.
 */
using TradingPlatform.BusinessLayer;


namespace TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance
{
    internal class EnabledPairColor
    {
        private bool enabled;
        private TradingPlatform.BusinessLayer.PairColor pairColor;
        public bool Enabled { get => enabled; set => enabled = value; }
        public TradingPlatform.BusinessLayer.PairColor PairColor { get => pairColor; set => pairColor = value; }
        public EnabledPairColor(bool enabled,TradingPlatform.BusinessLayer.PairColor pairColor)
        {
            Enabled = enabled;
            PairColor = pairColor;
        }
    }
}
