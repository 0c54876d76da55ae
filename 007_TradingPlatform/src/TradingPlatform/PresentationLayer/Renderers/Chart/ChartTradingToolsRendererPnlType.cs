using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Specifies the type of profit and loss (PnL) calculation displayed in the trading tool.
    /// </summary>
    /// <remarks>Use the values of this enumeration to control how profit and loss is presented to the user in
    /// trading interfaces. The available options include displaying PnL in currency, ticks, points, as a percentage, or
    /// a combination of these measures. The choice of type can affect both the units and the level of detail shown,
    /// which may influence user interpretation and decision-making.</remarks>
    public enum ChartTradingToolsRendererPnlType
    {
        /// <summary>
        /// Currency is 0, so a default value shows currency, not None.
        /// </summary>
        [Description("Currency")]
        Currency,

        [Description("Ticks")]
        Ticks,

        /// <summary>
        /// TicksAndCurrency is its own value, not a combination of Ticks and Currency.
        /// </summary>
        [Description("Ticks + Currency")]
        TicksAndCurrency,

        [Description("Points")]
        Points,

        [Description("Currency (Gross)")]
        CurrencyGross,

        [Description("Currency (Net)")]
        CurrencyNet,

        [Description("Ticks + Currency (Gross)")]
        TicksAndCurrencyGross,

        [Description("Ticks + Currency (Net)")]
        TicksAndCurrencyNet,

        /// <summary>
        /// None is 8, in the middle of the list, so it is not the default.
        /// </summary>
        [Description("None")]
        None,

        /// <summary>
        /// The percent variants come after None and continue the numbering at 9 and 10.
        /// </summary>
        [Description("Currency (Gross), %")]
        CurrencyGrossPercent,

        [Description("Currency (Net), %")]
        CurrencyNetPercent,
        
        // the order entry's position info names (046) for the same values; the last equals the member above, so the
        // values below keep their numbers
        Netted = Currency,
        NettedValue = CurrencyNet,
        Gross = CurrencyGross,
        GrossPercent = CurrencyGrossPercent,
        TicksByQuantity = TicksQty,
        PointsByQuantity = PointsQty,
        NettedPercent = CurrencyNetPercent,

        /// <summary>
        /// TicksQty and PointsQty are 11 and 12; inserting a member before them would change these
        /// numbers.
        /// </summary>
        [Description("Ticks (Qty)")]
        TicksQty,

        [Description("Points (Qty)")]
        PointsQty
    }
}
