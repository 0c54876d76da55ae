/*
 * Plain holder for three doubles named A, B and Sigma.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class LinearRegressionCoefficients
    {
        public double A { get; set; }
        public double B { get; set; }
        public double Sigma { get; set; }
    }
}
