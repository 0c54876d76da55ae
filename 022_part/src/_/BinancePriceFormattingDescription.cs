/*
 * Shows a long price scaled by 10000 as a decimal. For example, 12345 becomes 1.2345 before the
 * a.co.낒낡() format is applied.
 */
namespace 낙
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    internal class BinancePriceFormattingDescription : FormattingDescription<long>
    {
        public BinancePriceFormattingDescription(long value) : base(value)
        {
        }

        protected override string FormatValue(long value) => ((double)value / 10000).ToString(a.co.낒낡());
    }
}
