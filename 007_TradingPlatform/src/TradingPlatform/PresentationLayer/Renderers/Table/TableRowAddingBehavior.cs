namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет поведение добавления строки в таблицу.
    /// </summary>
    public enum TableRowAddingBehavior
    {
        /// <summary>
        /// Статичное.
        /// </summary>
        Static,
        /// <summary>
        /// Потоковое.
        /// </summary>
        Stream
    }
}
