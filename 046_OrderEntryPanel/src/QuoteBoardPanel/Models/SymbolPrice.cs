/*
 * Pairs one PriceInfo with its numeric value, which is NaN until set, and the text shown for it.
 */
using QuoteBoardPanel.Views;
using TradingPlatform.BusinessLayer;

namespace QuoteBoardPanel.Models
{
    internal sealed class SymbolPrice
    {
        public PriceInfo Info { get; set; }

        public double Value { get; set; }

        public string FormatedValue { get; set; }

        public SymbolPrice()
        {
            Value = double.NaN;
        }
    }
}
