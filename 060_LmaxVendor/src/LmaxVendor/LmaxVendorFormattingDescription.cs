/*
 * Formats a double setting for display, treating NaN as invalid on top of the base rules. A value
 * is shown as a price in the quoting currency of the symbol whose id was stored at construction,
 * looked up on this description's connection, and as a plain invariant-culture number when that
 * connection or symbol can't be found.
 */
using System.Globalization;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace LmaxVendor
{
    internal sealed class LmaxVendorFormattingDescription : FormattingDescription<double>
    {
        private readonly string _symbolId;

        public LmaxVendorFormattingDescription(string symbolId, double defaultValue)
            : base(defaultValue)
        {
            _symbolId = symbolId;
        }

        protected override bool IsValueValid(double value)
        {
            return !double.IsNaN(value) && base.IsValueValid(value);
        }

        protected override string FormatValue(double value)
        {
            var symbol = Core.Instance.Connections[ConnectionId]
                ?.BusinessObjects?.Symbols?.FirstOrDefault(s => s.Id == _symbolId);
            if (symbol == null) return value.ToString(CultureInfo.InvariantCulture);
            return symbol.QuotingCurrency.FormatPriceWithCurrency(value, true);
        }
    }
}
