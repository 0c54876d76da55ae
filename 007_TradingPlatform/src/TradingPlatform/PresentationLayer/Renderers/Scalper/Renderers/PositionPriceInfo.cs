/*
 * Holds a position's price together with its side; both are set once by the constructor and can't
 * be changed from outside, because the property setters are private.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers
{
    public class PositionPriceInfo
    {
        private double positionPrice;
        private Side positionSide;

        public double PositionPrice {
            get {
                return positionPrice;
            }
            private set {
                positionPrice = value;
            }
        }

        public Side PositionSide {
            get {
                return positionSide;
            }
            private set {
                positionSide = value;
            }
        }

        /// <summary>
        /// The price is stored as given, so NaN or zero passes through unchanged.
        /// </summary>
        public PositionPriceInfo(double positionPrice, Side positionSide) {
            PositionPrice = positionPrice;
            PositionSide = positionSide;
        }
    }
}
