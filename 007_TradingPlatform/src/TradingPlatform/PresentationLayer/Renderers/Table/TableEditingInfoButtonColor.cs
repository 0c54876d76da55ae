namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Цвет кнопки информации о редактировании плагина.
    /// </summary>
    public enum TableEditingInfoButtonColor
    {
        /// <summary>
        /// Стандартный.
        /// </summary>
        Default,
        /// <summary>
        /// Покупка.
        /// </summary>
        Buy,
        /// <summary>
        /// Продажа.
        /// </summary>
        Sell,
        /// <summary>
        /// Внимание.
        /// </summary>
        Warning,
        /// <summary>
        /// Информация.
        /// </summary>
        Info,
        /// <summary>
        /// Опасность.
        /// </summary>
        Danger,
        // the panels' names (confirm red, ignore orange)
        Red = Danger,
        Orange = Warning,
        // the event trading panel's binary option buttons: call as buy, put as sell, an unavailable one plain
        Call = Buy,
        Put = Sell,
        PutDisabled = Default
        ,
        // the option watchlist's group Buy button
        Green = Buy
    }
}
