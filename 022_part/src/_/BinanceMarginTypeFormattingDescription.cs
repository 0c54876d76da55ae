/*
 * Turns a ReduceOnlyMode into display text: null for the 낒냰낡 member, otherwise the value of
 * a.co.낒낵().
 */
namespace 낙
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    internal class BinanceMarginTypeFormattingDescription(ReduceOnlyMode value) : FormattingDescription<ReduceOnlyMode>(value)
    {
        protected override string FormatValue(ReduceOnlyMode value) => value == ReduceOnlyMode.낒냰낡 ? null : a.co.낒낵();
    }
}
