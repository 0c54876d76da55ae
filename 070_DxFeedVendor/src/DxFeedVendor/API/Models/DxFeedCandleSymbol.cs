/*
 * Builds the text form of a candle symbol from a base symbol, an optional exchange, and an
 * optional period and price type.
 */
using System.Text;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace DxFeedVendor.API.Models
{
    internal class DxFeedCandleSymbol
    {
        public string BaseSymbol { get; set; }
        public string Exghange { get; set; }
        public DxFeedPeriod? Period { get; set; }
        public DxFeedPriceType? PriceType { get; set; }

        public DxFeedCandleSymbol(string symbolId)
        {
            this.BaseSymbol = symbolId;
        }

        /// <summary>
        /// The result is the base symbol, then '@' and the exchange if one is set, then a braces
        /// block only when at least one property is set. Example: base ABC with only a price type
        /// gives ABC{=price=X}, where X is the value from GetEnumMember; with a period as well, it
        /// gives ABC{=P, price=X}, where P is the period's enum name.
        /// </summary>
        public override string ToString()
        {
            var builder = new StringBuilder();
            bool hasProperties = false;

            var result = this.BaseSymbol;
            if (!string.IsNullOrEmpty(this.Exghange))
                result += '@' + this.Exghange;

            // Appending properties if any
            builder.Append("{=");

            if (this.Period != null)
            {
                if (hasProperties)
                    builder.Append(", ");

                builder.Append(this.Period.ToString());
                hasProperties = true;
            }

            if (this.PriceType != null)
            {
                if (hasProperties)
                    builder.Append(", ");

                builder.Append("price=" + this.PriceType.GetEnumMember());
                hasProperties = true;
            }

            builder.Append("}");

            // Without any property, the prepared "{=}" text is discarded.
            if (hasProperties)
                result += builder;

            return result;
        }
    }
}
