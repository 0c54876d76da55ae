namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Группа с кнопками в делегате контрола кнопки.
    /// </summary>
    public enum ButtonGroupLocation
    {
        /// <summary>
        /// Неопределенный.
        /// </summary>
        None,
        /// <summary>
        /// Первый.
        /// </summary>
        First,
        /// <summary>
        /// Последний.
        /// </summary>
        Last,
        /// <summary>
        /// В середине.
        /// </summary>
        Middle
    }
}
