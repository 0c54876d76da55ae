namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Тип вставки строки.
    /// </summary>
    public enum TableDragRowType
    {
        /// <summary>
        /// Заменить.
        /// </summary>
        Replacing,
        /// <summary>
        /// Вставить.
        /// </summary>
        Inserting
    }
}
