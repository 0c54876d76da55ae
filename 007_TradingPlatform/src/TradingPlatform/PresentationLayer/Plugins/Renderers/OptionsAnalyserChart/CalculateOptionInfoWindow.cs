/*
 * Holds the figures for one calculated option point: a numeric Price plus PnL, Intrinstric, Delta,
 * Gamma, Vega, Theta and Rhoo, which are kept as already formatted strings. Each property simply
 * reads and writes its backing field, with no validation or change notification.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.OptionsAnalyserChart
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Algo.ComponentModel.CommonAttributes;
    using TradingPlatform.PresentationLayer.Plugins.Components;
    using TradingPlatform.PresentationLayer.Plugins.ComponentModel;

    public class CalculateOptionInfoWindow
    {
        /// <summary>
        /// Only Price is numeric; every other value is stored as text, so callers must format
        /// numbers before assigning them.
        /// </summary>
        private double _price;
        private string _pnL;
        private string _intrinstric;
        private string _delta;
        private string _gamma;
        private string _vega;
        private string _theta;
        private string _rhoo;

        public double Price
        {
            get => _price;
            set => _price = value;
        }

        public string PnL
        {
            get => _pnL;
            set => _pnL = value;
        }

        public string Intrinstric
        {
            get => _intrinstric;
            set => _intrinstric = value;
        }

        public string Delta
        {
            get => _delta;
            set => _delta = value;
        }

        public string Gamma
        {
            get => _gamma;
            set => _gamma = value;
        }

        public string Vega
        {
            get => _vega;
            set => _vega = value;
        }

        public string Theta
        {
            get => _theta;
            set => _theta = value;
        }

        public string Rhoo
        {
            get => _rhoo;
            set => _rhoo = value;
        }
    }
}
