/*
 * Wraps either a live position or a paper request behind one read-only view of symbol, side,
 * quantity, open price and implied volatility. Each getter checks the position first, then the
 * paper request, and falls back to a zero or NaN value when neither is set. For paper requests the
 * open price depends on the order type's behavior, and implied volatility is computed from the
 * request's own price and the underlier's last price.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.BusinessLayer.Utils;

namespace OptionAnalyticsPanel.Business
{
    public class PositionContainer
    {
        Position pos;
        PaperRequest paperRequest;

        public Symbol Symbol { get; private set; }

        public Side Side
        {
            get
            {
                if (pos != null)
                    return pos.Side;
                if (paperRequest != null)
                    return paperRequest.Side;

                // Falls back to the enum's zero value.
                return 0;
            }
        }

        public PositionContainer(Position pos)
        { 
            this.pos = pos;
            Symbol = this.pos.Symbol;
        }

        public PositionContainer(PaperRequest paperRequest)
        {
            this.paperRequest = paperRequest;
            Symbol = this.paperRequest.Symbol;
        }

        public double Quantity
        {
            get
            {
                if (pos != null)
                    return pos.Quantity;
                if (paperRequest != null)
                    return paperRequest.Quantity;

                return 0;
            }
        }

        public double OpenPrice
        {
            get
            {
                if (pos != null)
                    return pos.OpenPrice;
                if (paperRequest != null)
                {
                    var orderType = paperRequest.OrderType;
                    // A paper request without an order type has no open price.
                    if (orderType == null)
                        return double.NaN;

                    switch (orderType.Behavior)
                    {
                        case OrderTypeBehavior.Market:
                            // A market Buy is valued at the ask and a Sell at the bid. A missing
                            // symbol or quote gives NaN.
                            return paperRequest.Side == Side.Buy ? paperRequest.Symbol?.Ask ?? double.NaN : paperRequest.Symbol?.Bid ?? double.NaN;
                        // A stop order is valued at its trigger price.
                        case OrderTypeBehavior.Stop:
                            return paperRequest.TriggerPrice;
                        case OrderTypeBehavior.Limit:
                        case OrderTypeBehavior.Guided:
                            return paperRequest.Price;
                        // These behaviors have no single price to take, so callers get NaN.
                        case OrderTypeBehavior.Undefined:
                        case OrderTypeBehavior.StopLimit:
                        case OrderTypeBehavior.Iceberg:
                        case OrderTypeBehavior.Algo:
                        default:
                            return double.NaN;
                    }
                }
                return double.NaN;
            }
        }

        public double GetIV(PriceModel priceModel, OptionPriceType priceType, double intRate)
        {
            // A position lets the pricing model read the symbol itself; a paper request passes
            // expiry, strike, type and its own price, with 0 as the underlying price when no
            // underlier is set.
            if (pos != null)
                return priceModel.IV(pos.Symbol, priceType, intRate);
            else if (paperRequest != null)
                return priceModel.IV(paperRequest.Symbol.ExpirationDate, paperRequest.Symbol.StrikePrice, paperRequest.Symbol.OptionType, paperRequest.Price, paperRequest.Symbol.Underlier?.Last ?? 0, priceType, intRate);

            return 0;
        }
    }
}
