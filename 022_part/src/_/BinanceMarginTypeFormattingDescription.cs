namespace 낙
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    internal class BinanceMarginTypeFormattingDescription(낙낖 value) : FormattingDescription<낙낖>(value)
    {
        /// <summary>
        /// One enum value shows nothing; every other value shows the same fixed text.
        /// </summary>
        protected override string FormatValue(낙낖 value) => value == 낙낖.낒냰낡 ? null : a.co.낒낵();
    }
}
