/*
 * Read-only view over a streamer IVGreeks message. It exposes option sensitivities and implied
 * volatilities as nullable doubles, each read from the wrapped message on every access.
 */
using SelmeRen.Streamer.Message.Marketdata;

namespace SelmeRen.API.Models.MarketData
{
    public class SelmeRenGreeks : SelmeRenMarketData
    {
        private IVGreeks greeks { get; }
        public double? Delta { get { return greeks.Delta; } }
        public double? Gamma { get { return greeks.Gamma; } }
        public double? Vega { get { return greeks.Vega; } }
        public double? Rho { get { return greeks.Rho; } }
        public double? Theta { get { return greeks.Theta; } }
        public double? ImpliedVolatility { get { return greeks.ImpliedVolatility; } }
        public double? ImpliedVolatilityChange { get { return greeks.ImpliedVolatilityChange; } }
        public double? BidImpliedVolatility { get { return greeks.BidImpliedVolatility; } }
        public double? AskImpliedVolatility { get { return greeks.AskImpliedVolatility; } }

        /// <summary>
        /// Internal; the IVGreeks object is also passed to the base constructor, so it must convert
        /// to MarketdataMessage for that call to compile.
        /// </summary>
        internal SelmeRenGreeks(IVGreeks greeks) : base(greeks)
        {
            this.greeks = greeks;
        }
    }
}
